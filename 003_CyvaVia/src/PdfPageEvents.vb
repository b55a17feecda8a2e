' Receives page events from the PDF writer and passes only the page-start event on to the report
' builder that created it, which draws the header and reserves space. It is attached to the writer
' before the document opens.
Imports Lansaro_Componentes
Imports Lansaro_Componentes.Excessoes
Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Public Class PdfPageEvents
    Implements IPdfPageEvent

    ''' <summary>
    ''' Report builder whose header and spacing methods are called at the start of every page.
    ''' </summary>
    Private GeraPDF As GerarPDF

    Sub New(ByVal InstanciaGerarPDF As GerarPDF)
        GeraPDF = InstanciaGerarPDF
    End Sub

    ''' <summary>
    ''' The remaining callbacks are required by IPdfPageEvent and do nothing.
    ''' </summary>
    Public Sub OnChapter(ByVal writer As PdfWriter, ByVal document As Document, ByVal paragraphPosition As Single, ByVal title As Paragraph) Implements IPdfPageEvent.OnChapter
    End Sub

    Public Sub OnChapterEnd(ByVal writer As PdfWriter, ByVal document As Document, ByVal paragraphPosition As Single) Implements IPdfPageEvent.OnChapterEnd
    End Sub

    Public Sub OnCloseDocument(ByVal writer As PdfWriter, ByVal document As Document) Implements IPdfPageEvent.OnCloseDocument
    End Sub

    Public Sub OnEndPage(ByVal writer As PdfWriter, ByVal document As Document) Implements IPdfPageEvent.OnEndPage
    End Sub

    Public Sub OnGenericTag(ByVal writer As PdfWriter, ByVal document As Document, ByVal rect As Rectangle, ByVal text As String) Implements IPdfPageEvent.OnGenericTag
    End Sub

    Public Sub OnOpenDocument(ByVal writer As PdfWriter, ByVal document As Document) Implements IPdfPageEvent.OnOpenDocument
    End Sub

    Public Sub OnParagraph(ByVal writer As PdfWriter, ByVal document As Document, ByVal paragraphPosition As Single) Implements IPdfPageEvent.OnParagraph
    End Sub

    Public Sub OnParagraphEnd(ByVal writer As PdfWriter, ByVal document As Document, ByVal paragraphPosition As Single) Implements IPdfPageEvent.OnParagraphEnd
    End Sub

    Public Sub OnSection(ByVal writer As PdfWriter, ByVal document As Document, ByVal paragraphPosition As Single, ByVal depth As Integer, ByVal title As Paragraph) Implements IPdfPageEvent.OnSection
    End Sub

    Public Sub OnSectionEnd(ByVal writer As PdfWriter, ByVal document As Document, ByVal paragraphPosition As Single) Implements IPdfPageEvent.OnSectionEnd
    End Sub

    ''' <summary>
    ''' Runs as each new page begins: the header image and rule are drawn first, then CrieEspacos
    ''' adds blank rows to the flowing content, so the page's first content starts after that space.
    ''' </summary>
    Public Sub OnStartPage(ByVal writer As PdfWriter, ByVal document As Document) Implements IPdfPageEvent.OnStartPage
        GeraPDF.CrieCabecalho(writer, document)
        GeraPDF.CrieEspacos(document)
    End Sub
End Class
