' Lays out a DataTable of report rows, with group, subtotal and total rows, as a paged table and
' draws it into PDF pages or onto any graphics object that offers the same drawing calls. The
' constructor does all layout first. It splits the non-group columns into sections that fit the
' page width, wraps headings and cell text, and cuts rows into slices across pages, storing the
' result in Sections and Pages. DrawPage paints one stored page from that plan, using Text, Level
' and Background for cell content and shading, and Pdf calls DrawPage once per page. DrawPage and
' Pdf need the constructor to have paginated. WorkbookRowHeight uses only the sections and the
' wrapping.
Imports System.Globalization
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Public NotInheritable Class ReportDocument
    ''' <summary>
    ''' Prepared copy of the input table; report columns are looked up by the name "C" plus their
    ''' index in Config.Columnas, and each row's TipoFila marks it as "Total", "Subtotal" or another
    ''' kind of row.
    ''' </summary>
    Friend ReadOnly Data As DataTable
    Friend ReadOnly Config As ConfiguracionInformeNuevo
    ''' <summary>
    ''' Grouping column names ordered by NivelGrupo, so index 0 is the outermost group and the last
    ''' entry the innermost; Level and Background compare a row's level with index + 1.
    ''' </summary>
    Friend ReadOnly Groups As String()
    ''' <summary>
    ''' Sections are filled even when not paginating, one per column slice; Pages then holds every
    ''' section's pages in turn, each section starting on a fresh page.
    ''' </summary>
    Friend ReadOnly Sections As New List(Of Section)
    Friend ReadOnly Pages As New List(Of Page)
    Friend ReadOnly Culture As CultureInfo
    ''' <summary>
    ''' Cell chooses line height and text colour by comparing the font reference with _title and
    ''' _brand, so these exact instances must be passed in.
    ''' </summary>
    Private ReadOnly _font As New XFont("Arial", 9, XFontStyleEx.Regular)
    Private ReadOnly _bold As New XFont("Arial", 9, XFontStyleEx.Bold)
    Private ReadOnly _title As New XFont("Arial", 14, XFontStyleEx.Bold)
    Private ReadOnly _small As New XFont("Arial", 8, XFontStyleEx.Regular)
    Private ReadOnly _brand As New XFont("Arial", 6, XFontStyleEx.Italic)
    ''' <summary>
    ''' Points per centimetre, about 28.35; Config gives page size in centimetres.
    ''' </summary>
    Private Const Cm As Double = 72 / 2.54
    ''' <summary>
    ''' Line pitch of the 9 pt body font, 11.25 pt, shared by pagination and drawing so both agree
    ''' on row heights.
    ''' </summary>
    Private Const Leading As Double = 9 * 1.25

    Shared Sub New()
        ' PDFsharp's core build resolves no font by itself: it takes the Windows fonts on Windows,
        ' and the fonts that PDFsharp ships where a font can't be found.
        PdfSharp.Fonts.GlobalFontSettings.UseWindowsFontsUnderWindows = True
        ' Set only when no resolver is registered, so a resolver installed elsewhere in the
        ' process is kept.
        If PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver Is Nothing Then PdfSharp.Fonts.GlobalFontSettings.FallbackFontResolver = New PdfSharp.Snippets.Font.FailsafeFontResolver()
    End Sub
    ''' <summary>
    ''' Page width in points, from the centimetre setting.
    ''' </summary>
    Public ReadOnly Property Width As Double
        Get
            Return Config.AnchoPagina * Cm
        End Get
    End Property

    Public ReadOnly Property Height As Double
        Get
            Return Config.AltoPagina * Cm
        End Get
    End Property

    Public ReadOnly Property PageCount As Integer
        Get
            Return Pages.Count
        End Get
    End Property

    ''' <summary>
    ''' Layout of one column slice: its fields, their widths in points, the wrapped title and
    ''' headings, and the header height reserved above the rows on each of its pages.
    ''' </summary>
    Friend Class Section
        Public Fields As String()
        Public Widths As Double()
        Public Title As String
        Public TitleLines As String()
        Public Headings As String()()
        Public HeaderHeight As Double
    End Class

    ''' <summary>
    ''' Count wrapped lines of one row, starting at line Offset; a row too tall for the space left
    ''' becomes several slices on consecutive pages sharing the same Lines.
    ''' </summary>
    Friend Class Slice
        Public Row As DataRow
        Public Lines As String()()
        Public Offset As Integer
        Public Count As Integer
        Public Height As Double
    End Class

    Friend Class Page
        Public Section As Section
        Public Rows As New List(Of Slice)
    End Class

    ''' <summary>
    ''' Throws when either page side is under 5 cm, a section has no fields, or a section's headers
    ''' leave under 4 cm of page height; with paginate False only Sections are built.
    ''' </summary>
    Public Sub New(data As DataTable, config As ConfiguracionInformeNuevo, Optional paginate As Boolean = True)
        If config.AnchoPagina < 5 OrElse config.AltoPagina < 5 Then Throw New ArgumentException("El tamaño de página es demasiado pequeño.")
        Me.Config = PlantillasInformeNuevo.Copiar(config)
        Me.Data = FormatoInformeParalelo.Preparar(data, Me.Config)
        Culture = IdiomaInformes.Cultura(Me.Config)
        ' Only columns with a positive NivelGrupo become groups; the rest are the grade columns
        ' split across sections below.
        Groups = Me.Config.Columnas.Select(Function(c, i) New With {.Column = c, .Name = "C" & i.ToString(CultureInfo.InvariantCulture)}).Where(Function(c) c.Column.NivelGrupo > 0).OrderBy(Function(c) c.Column.NivelGrupo).Select(Function(c) c.Name).ToArray()
        Dim other = Me.Config.Columnas.Select(Function(c, i) New With {.Column = c, .Name = "C" & i.ToString(CultureInfo.InvariantCulture)}).Where(Function(c) c.Column.NivelGrupo = 0).Select(Function(c) c.Name).ToArray()
        Dim fixedFields As New List(Of String)(Groups)
        If config.MostrarVolumen Then fixedFields.Add("Volumen")
        If config.MostrarPeso Then fixedFields.Add("Peso")
        ' Each section gets about one column per 2 cm of usable width, less the fixed columns it
        ' repeats; a 21 cm page with two groups and Peso gives floor(18.9 / 2) - 3 = 6 grade
        ' columns.
        Dim maxName = Math.Max(1, CInt(Math.Floor((config.AnchoPagina - 2.1D) / 2D)) - fixedFields.Count)
        ' With 14 grade columns and 6 per section, Ceiling(14 / 6) gives 3 sections; no grade
        ' columns still gives one section of fixed columns.
        Dim slices = Math.Max(1, CInt(Math.Ceiling(other.Length / maxName)))
        Using measure = XGraphics.CreateMeasureContext(New XSize(Width, Height), XGraphicsUnit.Point, XPageDirection.Downwards, Nothing)
            For i As Integer = 0 To slices - 1
                Dim fields = fixedFields.Concat(other.Skip(i * maxName).Take(maxName)).ToArray()
                If fields.Length = 0 Then Throw New ArgumentException("El informe no tiene columnas visibles.")
                ' Relative weights: first group 0.9, other groups 1.5, Peso and Volumen 1.4, grade
                ' columns 1.1.
                Dim widths = fields.Select(Function(f) If(Groups.Contains(f), If(f = Groups.First, 0.9, 1.5), If(f = "Peso" OrElse f = "Volumen", 1.4, 1.1))).ToArray()
                ' Weights are scaled to the page width less 2.1 cm and floored to a thousandth of
                ' a centimetre; weights 0.9, 1.5, 1.4, 1.1 on 18.9 cm give the first column 3.471
                ' cm, about 98.4 pt.
                widths = widths.Select(Function(w) Math.Floor((config.AnchoPagina - 2.1D) * w / widths.Sum * 1000) / 1000 * Cm).ToArray()
                ' When split, the title names the grade range of this section, such as "7-12 / 14"
                ' for the second of three sections of six.
                Dim titleText = config.Titulo & If(slices > 1, " · " & IdiomaInformes.Texto(config, "Leyes", "Grades") & " " & (i * maxName + 1).ToString(CultureInfo.InvariantCulture) & "-" & Math.Min(other.Length, (i + 1) * maxName).ToString(CultureInfo.InvariantCulture) & " / " & other.Length.ToString(CultureInfo.InvariantCulture), "")
                Dim fieldLines = fields.Select(Function(f, k) Wrap(measure, IdiomaInformes.TituloMedida(config, f, Me.Data.Columns(f).Caption), _bold, widths(k) - 4)).ToArray()
                ' The title spans all but the last column, which DrawPage keeps for the brand
                ' text.
                Dim titleLines = Wrap(measure, titleText, _title, widths.Sum - If(fields.Length > 1, widths.Last, 0) - 4)
                Dim currentSection As New Section With {.Fields = fields, .Widths = widths, .Title = titleText, .TitleLines = titleLines, .Headings = fieldLines}
                ' Title block, plus a half-centimetre totals row, plus the heading block; one
                ' title line and two heading lines give 22.68 + 14.17 + 26.5, about 63.35 pt.
                currentSection.HeaderHeight = Math.Max(0.8 * Cm, titleLines.Length * 17.5 + 4) + Cm / 2 + Math.Max(Cm / 2, currentSection.Headings.Max(Function(h) h.Length) * Leading + 4)
                If currentSection.HeaderHeight > Height - 4 * Cm Then Throw New ArgumentException("Los encabezados no caben en la página seleccionada.")
                Sections.Add(currentSection)
                ' Unpaginated documents stop here, after the header checks.
                If Not paginate Then Continue For
                Dim currentPage As New Page With {.Section = currentSection}
                ' Rows start below the 1 cm top margin and the section header.
                Dim used As Double = Cm + currentSection.HeaderHeight
                Pages.Add(currentPage)
                For Each row As DataRow In Me.Data.Rows
                    ' The grand total is shown in the header's totals row, not among the rows.
                    If Convert.ToString(row("TipoFila"), CultureInfo.InvariantCulture) = "Total" Then Continue For
                    Dim lines = fields.Select(Function(f, k) Wrap(measure, Text(row, f), _font, widths(k) - 4)).ToArray()
                    Dim offset As Integer = 0
                    ' Wrap returns at least one line per cell, so every row takes at least one
                    ' slice.
                    Dim remaining As Integer = lines.Max(Function(l) l.Length)
                    While remaining > 0
                        ' The bottom 2 cm hold the footer; 4 pt is the cell padding added to each
                        ' slice height.
                        Dim available As Integer = CInt(Math.Floor((Height - 2 * Cm - used - 4) / Leading))
                        ' A page with no room for a line or under half a centimetre left is closed
                        ' and a new one opened with the header repeated; the header check above
                        ' leaves room for at least two lines there.
                        If available < 1 OrElse Height - 2 * Cm - used < Cm / 2 Then
                            currentPage = New Page With {.Section = currentSection}
                            Pages.Add(currentPage)
                            used = Cm + currentSection.HeaderHeight
                            available = Math.Max(1, CInt(Math.Floor((Height - 2 * Cm - used - 4) / Leading)))
                        End If
                        ' As many of the row's remaining lines as fit go on this page; the rest
                        ' carry over through offset.
                        Dim count As Integer = Math.Min(remaining, available)
                        Dim sliceHeight As Double = Math.Max(Cm / 2, count * Leading + 4)
                        currentPage.Rows.Add(New Slice With {.Row = row, .Lines = lines, .Offset = offset, .Count = count, .Height = sliceHeight})
                        used += sliceHeight
                        remaining -= count
                        offset += count
                    End While
                Next
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Null gives an empty string; numbers are formatted with the report culture, other values
    ''' converted with it.
    ''' </summary>
    Friend Function Text(row As DataRow, field As String) As String
        If row.IsNull(field) Then Return ""
        If MotorInformeNuevo.EsNumerico(Data.Columns(field).DataType) Then
            ' Group keys print up to 15 decimals without grouping separators; other numbers use
            ' "N" with the column's Decimales property or 2, so Decimales 3 turns 1234.5 into
            ' "1,234.500" under an English culture.
            Dim format = If(Groups.Contains(field), "0.###############", "N" & Convert.ToString(If(Data.Columns(field).ExtendedProperties("Decimales"), 2), CultureInfo.InvariantCulture))
            Return CType(row(field), IFormattable).ToString(format, Culture)
        End If
        Return Convert.ToString(row(field), Culture)
    End Function

    Friend Function TotalRow() As DataRow
        ' Returns the first row marked "Total", or Nothing when there is none.
        Return Data.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) Convert.ToString(r("TipoFila"), CultureInfo.InvariantCulture) = "Total")
    End Function

    ''' <summary>
    ''' A subtotal's level is the number after the last space in Etiqueta, passed through Clamp with
    ''' bounds 1 and the group count, so "... 2" gives 2; detail rows and unparsable labels get
    ''' Groups.Length.
    ''' </summary>
    Friend Function Level(row As DataRow) As Integer
        Dim n As Integer
        Return If(Convert.ToString(row("TipoFila"), CultureInfo.InvariantCulture) = "Subtotal" AndAlso Integer.TryParse(Convert.ToString(row("Etiqueta"), CultureInfo.InvariantCulture).Split(" "c).Last, n), Clamp(n, 1, Math.Max(1, Groups.Length)), Groups.Length)
    End Function

    Friend Function Background(row As DataRow, field As String) As String
        Dim rowLevel = Me.Level(row)
        Dim index = Array.IndexOf(Groups, field)
        ' With Subtotales on, three groups and a level-2 subtotal, group column 0 stays white
        ' while group columns 1 and 2 and all other columns get "#C0C0C0"; levels 1 to 4 and
        ' beyond map to the four colours, and detail rows are white.
        Return If(Config.Subtotales AndAlso (index < 0 OrElse rowLevel <= index + 1) AndAlso rowLevel < Groups.Length AndAlso rowLevel >= 1, New String() {"#6E9ECA", "#C0C0C0", "#DCE6F1", "#E6E0EC"}(Math.Min(rowLevel - 1, 3)), "#FFFFFF")
    End Function

    ''' <summary>
    ''' Measures through late binding, so g may be any object with a MeasureString call; carriage
    ''' returns are dropped, each line feed starts a paragraph, and an empty paragraph yields one
    ''' empty line.
    ''' </summary>
    Private Shared Function Wrap(g As Object, value As String, font As XFont, width As Double) As String()
        Dim lines As New List(Of String)
        For Each paragraph In If(value, "").Replace(vbCr, "").Split(ControlChars.Lf)
            If paragraph.Length = 0 Then
                lines.Add("")
                Continue For
            End If
            Dim pending = paragraph
            Do
                ' Binary search for the longest prefix that fits; found starts at 1 so each line
                ' takes at least one character even when that overflows, and the loop always
                ' advances.
                Dim low = 1, high = pending.Length, found = 1
                While low <= high
                    Dim middle = (low + high) \ 2
                    If g.MeasureString(pending.Substring(0, middle), font).Width <= Math.Max(1, width) Then found = middle : low = middle + 1 Else high = middle - 1
                End While
                If found < pending.Length Then
                    ' Breaks at the last space inside the fitting prefix; a space at index 0 is
                    ' ignored, so one long word is cut mid-word.
                    Dim space = pending.LastIndexOf(" "c, Math.Max(0, found - 1), found)
                    If space > 0 Then found = space
                    ' Steps back one character so a surrogate pair is never split across lines.
                    If found > 1 AndAlso Char.IsHighSurrogate(pending(found - 1)) Then found -= 1
                End If
                lines.Add(pending.Substring(0, found).TrimEnd())
                pending = pending.Substring(found).TrimStart()
            Loop While pending.Length > 0
        Next
        Return lines.ToArray()
    End Function

    ''' <summary>
    ''' Converts an HTML colour string through System.Drawing into an XColor.
    ''' </summary>
    Private Shared Function Ink(hex As String) As XColor
        Return XColor.FromArgb(System.Drawing.ColorTranslator.FromHtml(hex).ToArgb())
    End Function

    ''' <summary>
    ''' Fills the background, draws only the requested borders, and stacks lines vertically centred
    ''' with at least 2 pt at the top; text is inset 2 pt on each side, matching the width - 4 used
    ''' when wrapping.
    ''' </summary>
    Private Sub Cell(g As Object, bounds As XRect, lines As IEnumerable(Of String), font As XFont, backColor As String, right As Boolean, Optional white As Boolean = False, Optional top As Boolean = True, Optional bottom As Boolean = True, Optional left As Boolean = True, Optional borderRight As Boolean = True)
        g.DrawRectangle(New XSolidBrush(Ink(backColor)), bounds)
        Dim pen As New XPen(XColors.Black, 0.4)
        If top Then g.DrawLine(pen, bounds.Left, bounds.Top, bounds.Right, bounds.Top)
        If bottom Then g.DrawLine(pen, bounds.Left, bounds.Bottom, bounds.Right, bounds.Bottom)
        If left Then g.DrawLine(pen, bounds.Left, bounds.Top, bounds.Left, bounds.Bottom)
        If borderRight Then g.DrawLine(pen, bounds.Right, bounds.Top, bounds.Right, bounds.Bottom)
        Dim format As New XStringFormat With {.Alignment = If(right, XStringAlignment.Far, XStringAlignment.Near), .LineAlignment = XLineAlignment.Near}
        Dim textLines = lines.ToArray()
        ' Only the 14 pt title exceeds 10 pt, giving 17.5 pt lines, the figure used for title
        ' height in the constructor and DrawPage.
        Dim lineHeight = If(font.Size > 10, font.Size * 1.25, Leading)
        ' Three 11.25 pt lines in a 45 pt cell start 5.625 pt down; taller content keeps the 2 pt
        ' minimum and may run past the bottom.
        Dim y = bounds.Y + Math.Max(2, (bounds.Height - textLines.Length * lineHeight) / 2)
        For Each line In textLines
            ' Empty lines draw nothing but still take their line height.
            If line.Length > 0 Then g.DrawString(line, font, If(white, XBrushes.White, If(font Is _title, XBrushes.SteelBlue, If(font Is _brand, XBrushes.Blue, XBrushes.Black))), New XRect(bounds.X + 2, y, Math.Max(1, bounds.Width - 4), lineHeight + 2), format)
            y += lineHeight
        Next
    End Sub

    ' g is the XGraphics of a PDF page, or the ReportGdiGraphics of a preview page.
    Public Sub DrawPage(g As Object, number As Integer)
        ' Number is a zero-based index into Pages; the page is drawn top-down as title, totals
        ' row, headings, row slices, then a footer 2 cm above the bottom.
        Dim currentPage = Pages(number)
        Dim currentSection = currentPage.Section
        Dim widths = currentSection.Widths
        Dim y = Cm
        g.DrawRectangle(XBrushes.White, 0, 0, Width, Height)
        ' Must match the title block in the constructor's HeaderHeight, or the headings below
        ' would take the wrong height.
        Dim titleHeight = Math.Max(0.8 * Cm, currentSection.TitleLines.Length * 17.5 + 4)
        Dim titleWidth = widths.Sum - If(widths.Length > 1, widths.Last, 0)
        Cell(g, New XRect(Cm, y, titleWidth, titleHeight), currentSection.TitleLines, _title, "#FFFFFF", False, False, False, True, False, False)
        If widths.Length > 1 Then Cell(g, New XRect(Cm + titleWidth, y, widths.Last, titleHeight), {"RecMin"}, _brand, "#FFFFFF", True, False, False, True, False, False)
        y += titleHeight
        Dim total = TotalRow()
        Dim x = Cm
        For i As Integer = 0 To currentSection.Fields.Length - 1
            Dim field = currentSection.Fields(i)
            Dim index = Array.IndexOf(Groups, field)
            Dim value = ""
            ' Totals row: the innermost group column shows "Total =" in white on steel blue, other
            ' group columns are blank and borderless, and every other field shows the Total row's
            ' value when one exists.
            If index = Groups.Length - 1 AndAlso index >= 0 Then value = "Total ="
            If index < 0 AndAlso total IsNot Nothing Then value = Text(total, field)
            Dim isTotal = index >= 0 AndAlso index = Groups.Length - 1, group = index >= 0 AndAlso Not isTotal
            Cell(g, New XRect(x, y, widths(i), Cm / 2), {value}, If(isTotal, _bold, _font), If(isTotal, "#4682B4", If(group, "#FFFFFF", "#F5F5F5")), True, isTotal, Not group, Not group, Not group, Not group)
            x += widths(i)
        Next
        y += Cm / 2
        ' What remains of HeaderHeight is the heading block computed in the constructor.
        Dim headingHeight = currentSection.HeaderHeight - titleHeight - Cm / 2
        x = Cm
        For i As Integer = 0 To currentSection.Fields.Length - 1
            Cell(g, New XRect(x, y, widths(i), headingHeight), currentSection.Headings(i), _bold, "#4682B4", Not Groups.Contains(currentSection.Fields(i)), True, True, True, True, True)
            x += widths(i)
        Next
        y += headingHeight
        For Each rowSlice In currentPage.Rows
            x = Cm
            For i As Integer = 0 To currentSection.Fields.Length - 1
                Dim field = currentSection.Fields(i)
                Dim index = Array.IndexOf(Groups, field)
                Dim group = Config.Subtotales AndAlso index >= 0
                Dim rowLevel As Integer = Me.Level(rowSlice.Row)
                ' With Subtotales on, group cells draw top and bottom borders only at or below the
                ' row's level, a left border only at its level, and a right border only on the
                ' innermost group, so repeated outer group cells of detail rows appear merged.
                Cell(g, New XRect(x, y, widths(i), rowSlice.Height), rowSlice.Lines(i).Skip(rowSlice.Offset).Take(rowSlice.Count), _font, Background(rowSlice.Row, field), index < 0, False, Not group OrElse rowLevel <= index + 1, Not group OrElse rowLevel <= index + 1, Not group OrElse rowLevel = index + 1, Not group OrElse index = Groups.Length - 1)
                x += widths(i)
            Next
            y += rowSlice.Height
        Next
        ' Page numbers are one-based and shown with the total page count across all sections.
        Dim note = Config.NotaPie & "     " & IdiomaInformes.Texto(Config, "Página ", "Page ") & (number + 1).ToString(Culture) & IdiomaInformes.Texto(Config, " de ", " of ") & PageCount.ToString(Culture)
        Cell(g, New XRect(Cm, Height - 2 * Cm, widths.Sum, Cm), Wrap(g, note, _small, widths.Sum - 4), _small, "#FFFFFF", False, False, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Adds one PDF page per laid-out page at the configured size, draws it, and returns the saved
    ''' document as bytes; title, author and creator are written to the document info.
    ''' </summary>
    Public Function Pdf() As Byte()
        Using document As New PdfDocument
            document.Info.Title = Config.Titulo
            document.Info.Author = "LanriTra"
            document.Info.Creator = "RecMin X"
            For number = 0 To Pages.Count - 1
                Dim pdfPage = document.AddPage()
                pdfPage.Width = XUnit.FromPoint(Width)
                pdfPage.Height = XUnit.FromPoint(Height)
                Using g = XGraphics.FromPdfPage(pdfPage)
                    DrawPage(g, number)
                End Using
            Next
            Using buffer As New MemoryStream
                ' False keeps the stream open so its contents can be read after saving.
                document.Save(buffer, False)
                Return buffer.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Row height in points for the tallest wrapped cell of a row in a section, bounded 15 to 409;
    ''' three lines give 3 * 11.25 + 4 = 37.75.
    ''' </summary>
    Friend Function WorkbookRowHeight(g As XGraphics, row As DataRow, section As Section) As Double
        Dim lines = section.Fields.Select(Function(f, i) Wrap(g, Text(row, f), _font, section.Widths(i) - 4).Length).Max()
        Return Math.Min(409, Math.Max(15, lines * Leading + 4))
    End Function
End Class
