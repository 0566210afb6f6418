Imports System.Data
Imports System.Drawing
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml.Linq
Imports Newtonsoft.Json.Linq
Imports PdfSharp.Pdf.IO
Imports QuavaRex.BlockReports

Public Class BlockReportOutputTests

    ''' <summary>
    ''' The three-row factor report: OX, SU and the grand total.
    ''' </summary>
    Private Shared Function Report() As DataTable
        Return MotorInformeNuevo.Calcular(Blocks(), Configuration())
    End Function

    ''' <summary>A report of <paramref name="count"/> lithologies, one block each.</summary>
    Private Shared Function LongReport(count As Integer, config As ConfiguracionInformeNuevo) As DataTable
        Dim blocks = BlockReportData.Blocks()
        ' Clears the sample rows but keeps the schema, then adds one 100 t block per lithology
        ' named L001, L002 and so on with gold i / 10, so each lithology is its own group row and
        ' the report grows with count.
        blocks.Rows.Clear()
        For i = 1 To count
            blocks.Rows.Add("L" & i.ToString("000"), 10, i / 10, 0.5, 100.0, 1.0, 40.0)
        Next
        Return MotorInformeNuevo.Calcular(blocks, config)
    End Function

    <Fact>
    Public Sub PdfOpensAndShowsTheTable()
        Dim config = Configuration()
        Dim pdf = ReportPreview.Pdf(Report(), config)

        Using document = PdfReader.Open(New MemoryStream(pdf), PdfDocumentOpenMode.Import)
            Assert.Equal(1, document.PageCount)
            Assert.Equal("Leyes por litología", document.Info.Title)
            Dim page = document.Pages(0)
            ' 29.7 cm in points is 29.7 × 72 / 2.54 ≈ 841.89, compared to two decimals.
            Assert.Equal(29.7 * 72 / 2.54, page.Width.Point, 2)
            ' Import mode only reads the document; the first content stream is decoded as
            ' ISO-8859-1 so accented text such as Litología matches byte for byte.
            Dim content = Encoding.GetEncoding("iso-8859-1").GetString(page.Contents.Elements.GetDictionary(0).Stream.UnfilteredValue)
            ' Title, the totals under it, headings, the two group rows and the footer.
            For Each expected In {"Leyes por litología", "Total =", "700.00", "Litología", "Au g/t", "OX", "2.50", "0.125", "SU", "300.00", "Mina Norte     Page 1 of 1"}
                ' Each text must appear as a literal show-text operation: 700.00 is the total
                ' weight, 2.50 and 0.125 are OX's gold and copper (copper with three decimals),
                ' 300.00 is SU's weight.
                Assert.Contains("(" & expected & ") Tj", content)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub PreviewDrawsThePdfPagesOnGdiAndPagesThroughThem()
        Dim config = Configuration()
        ' Eighty one-block lithologies run past one page, so a second page exists to draw and to
        ' page to.
        Dim data = LongReport(80, config)
        Dim document As New ReportDocument(data, config, True)
        ' The export callback does nothing; the test only pages through the window.
        Using pages As New ReportPages(data, config), window As New ReportPreviewWindow(pages, config, Sub(format, owner) Return)
            Assert.Equal(document.PageCount, pages.Images.Count)
            Assert.True(pages.Images.Count > 1)
            ' A page is the heading band (#4682B4) over rows of dark text on white.
            Using bitmap As New Bitmap(842, 595), g = Graphics.FromImage(bitmap)
                g.Clear(Color.White)
                ' Page index 1 is scaled into an 842 × 595 bitmap cleared to white, so only drawn
                ' pixels differ from the background.
                g.DrawImage(pages.Images(1), ReportPreviewWindow.FitPageToBounds(New RectangleF(0, 0, 842, 595), pages.SizeCm))
                Dim colours = Enumerable.Range(0, 842 * 595).Select(Function(i) bitmap.GetPixel(i Mod 842, i \ 842).ToArgb()).ToList()
                ' More than 5000 exact band pixels and over 500 dark ones out of 842 × 595 show
                ' the page image is not blank.
                Assert.True(colours.Where(Function(c) c = Color.FromArgb(70, 130, 180).ToArgb()).Count() > 5000)
                Assert.True(colours.Where(Function(c) Color.FromArgb(c).GetBrightness() < 0.3F).Count() > 500)
            End Using
            window.Show()
            Assert.Equal(pages.Images.Count, window.Canvas.PageCount)
            ' An index past the end is clamped to the last page rather than rejected.
            window.Canvas.PageIndex = 99
            Assert.Equal(pages.Images.Count - 1, window.Canvas.PageIndex)
            window.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ExcelWorkbookHoldsTheFigures()
        Dim workbook = ReportPreview.Excel(Report(), Configuration())

        Using zip As New ZipArchive(New MemoryStream(workbook))
            Assert.NotNull(zip.GetEntry("[Content_Types].xml"))
            Assert.NotNull(zip.GetEntry("xl/workbook.xml"))
            Dim s As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
            Dim sheet = XDocument.Load(zip.GetEntry("xl/worksheets/sheet1.xml").Open())
            ' Finds a cell by its r reference; Single fails the test if the cell is missing or
            ' written twice.
            Dim cell = Function(reference As String) sheet.Descendants(s + "c").Single(Function(c) c.Attribute("r").Value = reference)
            ' Row 1 the title, row 2 the totals, row 3 the headings, then one row a group:
            ' Litología, Volumen, Peso, Au, Cu.
            Assert.Equal("Leyes por litología", cell("A1").Value)
            Assert.Equal("Total =", cell("A2").Value)
            Dim number = Function(reference As String) Double.Parse(cell(reference).Value, Globalization.CultureInfo.InvariantCulture)
            ' The totals row holds the report's total volume 280 and weight 700 under the Volume
            ' and Weight headings.
            Assert.Equal({280.0, 700.0}, {"B2", "C2"}.Select(number))
            Assert.Equal({"Litología", "Volume", "Weight", "Au g/t", "Cu %"}, {"A3", "B3", "C3", "D3", "E3"}.Select(Function(r) cell(r).Value))
            Assert.Equal({"OX", "SU"}, {"A4", "A5"}.Select(Function(r) cell(r).Value))
            ' Values are parsed with the invariant culture because the sheet XML stores numbers
            ' with a dot.
            Assert.Equal({160, 400, 2.5, 0.125, 120, 300, 2, 1}, {"B4", "C4", "D4", "E4", "B5", "C5", "D5", "E5"}.Select(number))
            ' No row after 5: below the headings come only the OX and SU rows, and the totals
            ' appear in row 2.
            Assert.Empty(sheet.Descendants(s + "row").Where(Function(r) CInt(r.Attribute("r").Value) > 5))
        End Using
    End Sub

    <Fact>
    Public Sub CsvAndJsonExportTheReportRows()
        Dim folder = TempFolder()
        Dim report = BlockReportOutputTests.Report()
        Dim csv = Path.Combine(folder, "informe.csv"), json = Path.Combine(folder, "informe.json")
        Dim previous = Threading.Thread.CurrentThread.CurrentCulture
        ' The culture is forced to invariant and restored in Finally, so the exported decimal
        ' separator does not depend on the machine and later tests keep their culture.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        Try
            SalidaInformeNuevo.ExportarCsv(csv, report)
            SalidaInformeNuevo.ExportarJson(json, report)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = previous
        End Try

        Dim lines = File.ReadAllLines(csv, Encoding.UTF8)
        ' Every cell is quoted and separated by semicolons; the first column is the row label,
        ' blank on group rows, and numbers appear as their values print, 400 for OX but 300.0 for
        ' SU.
        Assert.Equal({"""Grupo / total"";""Litología"";""Au g/t"";""Cu %"";""Weight"";""Volume""",
                      """"";""OX"";""2.5"";""0.125"";""400"";""160""",
                      """"";""SU"";""2"";""1"";""300.0"";""120.0""",
                      """TOTAL GENERAL"";"""";""2.2857142857142857142857142857"";""0.5"";""700.0"";""280.0"""}, lines)
        Dim parsed = JObject.Parse(File.ReadAllText(json))
        Assert.Equal({"Etiqueta", "C0", "C1", "C2", "Peso", "Volumen"}, parsed("Columnas").Select(Function(c) CStr(c("Campo"))))
        Assert.Equal("SU", CStr(parsed("Filas")(1)("C0")))
        Assert.Equal(300D, CDec(parsed("Filas")(1)("Peso")))
        ' The total row's empty lithology is a JSON null, while the CSV writes it as an empty
        ' quoted cell.
        Assert.Equal(JTokenType.Null, parsed("Filas")(2)("C0").Type)
    End Sub

    <Fact>
    Public Sub CsvQuotesEveryCellAndDefusesFormulas()
        Dim table As New DataTable()
        table.Columns.Add("Nota", GetType(String))
        table.Rows.Add("=HYPERLINK(""x"")")
        table.Rows.Add("+1")
        table.Rows.Add("a;b")
        Dim csv = Path.Combine(TempFolder(), "notas.csv")

        SalidaInformeNuevo.ExportarCsv(csv, table)

        ' Cells starting with = or + gain a leading apostrophe so a spreadsheet shows them as
        ' text, inner quotes are doubled, and a;b stays one cell because it is quoted.
        Assert.Equal({"""Nota""", """'=HYPERLINK(""""x"""")""", """'+1""", """a;b"""}, File.ReadAllLines(csv))
    End Sub

    <Fact>
    Public Sub ManyGradesSplitIntoSectionsAndTheHeaderMustFitThePage()
        Dim config = Configuration()
        ' Three fixed columns (group, volume, weight) leave 13 - 3 = 10 grades a section on 29.7 cm,
        ' so 13 grades take two sections of a page each.
        For i = 1 To 11
            ' Eleven more weighted gold columns join AU and CU for 13 grades.
            config.Columnas.Add(New ColumnaInformeNuevo With {.Campo = "AU", .Titulo = "Au " & i.ToString(), .Agregacion = "Media ponderada"})
        Next
        Dim report As New ReportDocument(MotorInformeNuevo.Calcular(Blocks(), config), config, True)
        Assert.Equal(2, report.PageCount)

        Dim small = Configuration()
        ' Title, totals and headings take at least 51 pt; a 5 cm page leaves them 28 pt.
        small.AltoPagina = 5
        ' The report comes from the default configuration; only the document uses the 5 cm page,
        ' so the header check happens when the document is laid out.
        Assert.Throws(Of ArgumentException)(Function() New ReportDocument(MotorInformeNuevo.Calcular(Blocks(), Configuration()), small, True))
    End Sub
End Class
