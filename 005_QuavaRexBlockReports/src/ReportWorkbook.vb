' Builds an Excel .xlsx package in memory from a ReportDocument, with one worksheet per report
' section, and returns the zipped bytes. Each sheet has three header rows: a title row, a totals
' row and a heading row. They are frozen above the data rows and followed by column widths, page
' setup and a footer. Cell styles are created on demand by a deduplicating format function. Its
' collected fill colors and style records become styles.xml only after every sheet is built, so
' the styles part must stay after the section loop. The workbook, relationship and content-type
' parts grow alongside the sheets and are written at the end, and the zip must be closed before
' the stream's bytes are read.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Xml.Linq
Imports PdfSharp.Drawing

'Excel OOXML workbook generation for report sections.

Friend NotInheritable Class ReportWorkbook

    ''' <summary>
    ''' Main SpreadsheetML namespace, used for every workbook, sheet and style element.
    ''' </summary>
    Private Shared ReadOnly S As XNamespace = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
    ''' <summary>
    ''' Office relationships namespace, used for the r:id attribute on sheet entries and as the base
    ''' of relationship Type URIs such as ".../worksheet" and ".../styles".
    ''' </summary>
    Private Shared ReadOnly R As XNamespace = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"

    ''' <summary>
    ''' Converts a zero-based column index to Excel letters in bijective base 26. Each letter comes
    ''' from index Mod 26, and index \ 26 - 1 moves to the next letter, the minus one allowing for
    ''' there being no zero digit. For example 0 gives "A", 25 gives "Z", 26 gives "A" then loops
    ''' with 0 to give "AA", and 27 gives "AB".
    ''' </summary>
    Private Shared Function Column(index As Integer) As String
        Dim value As String = ""
        Do
            value = ChrW(65 + index Mod 26) & value
            index = index \ 26 - 1
        Loop While index >= 0
        Return value
    End Function


    'Generates the workbook bytes from the report data and rendering context.
    Public Shared Function Write(report As ReportDocument) As Byte()
        ' Each sheet puts three header rows above the data rows, so this limit keeps the sheet
        ' under Excel's 1,048,576-row maximum. Rows of type Total are skipped later, so the count
        ' is an upper bound.
        If report.Data.Rows.Count > 1048570 Then
            Throw New ArgumentException("El informe supera el número de filas de Excel.")
        End If

        ' Fill colors in fillId order. The two empty entries reserve fill ids 0 and 1, which
        ' styles.xml fills with the none and gray125 patterns, so real colors start at id 2.
        Dim fills As New List(Of String) From {"", ""}
        ' Collects the cellXfs records in index order; the formats dictionary below maps a style
        ' key to its position here so identical styles are shared.
        Dim cells As New List(Of XElement)
        Dim formats As New Dictionary(Of String, Integer)

        ' Returns the cellXfs index for a combination of fill color, font id, number format id,
        ' right alignment and border bitmask, creating the record on first use. The key joins all
        ' five values, so the title style is "#FFFFFF:2:0:False:8". The ids passed in must match
        ' those written later in numFmts, fonts and borders.
        Dim format =
            Function(color As String, font As Integer, number As Integer, right As Boolean, borders As Integer) As Integer
                Dim key = color & ":" & font.ToString() & ":" & number.ToString() & ":" & right.ToString() & ":" & borders.ToString()
                Dim index As Integer
                If formats.TryGetValue(key, index) Then Return index

                ' A color not seen before is appended to fills, and its position becomes the
                ' fillId.
                Dim fill = fills.IndexOf(color)
                If fill < 0 Then
                    fill = fills.Count
                    fills.Add(color)
                End If

                ' New styles take the next position, so the returned index is the value written to
                ' each cell's s attribute.
                index = cells.Count
                formats.Add(key, index)
                cells.Add(New XElement(S + "xf",
                                       New XAttribute("numFmtId", number),
                                       New XAttribute("fontId", font),
                                       New XAttribute("fillId", fill),
                                       New XAttribute("borderId", borders),
                                       New XAttribute("xfId", 0),
                                       New XAttribute("applyNumberFormat", 1),
                                       New XAttribute("applyFill", 1),
                                       New XAttribute("applyFont", 1),
                                       New XAttribute("applyAlignment", 1),
                                       New XElement(S + "alignment",
                                                    New XAttribute("horizontal", If(right, "right", "left")),
                                                    New XAttribute("vertical", "center"),
                                                    New XAttribute("wrapText", 1))))
                Return index
            End Function

        ' Registers the plain white, left-aligned, borderless style first so it occupies cellXfs
        ' index 0, which Excel applies to unstyled cells.
        format("#FFFFFF", 0, 0, False, 0)

        Using stream As New MemoryStream()
            ' A PdfSharp measuring context sized to the report page. It draws nothing and is only
            ' handed to WorkbookRowHeight so data row heights can be derived from measured text.
            Using graphics = XGraphics.CreateMeasureContext(New PdfSharp.Drawing.XSize(report.Width, report.Height), XGraphicsUnit.Point, XPageDirection.Downwards, Nothing)

                ' leaveOpen is True so the MemoryStream survives disposal of the archive. The
                ' archive must be disposed first, because that writes the zip central directory;
                ' this is why ToArray is called only after this block ends.
                Using zip As New ZipArchive(stream, ZipArchiveMode.Create, True)

                    ' Saves one XML element as a complete document into a new zip entry at the
                    ' given path.
                    Dim add = Sub(name As String, xml As XElement)
                                  Using part As Stream = zip.CreateEntry(name, CompressionLevel.Optimal).Open()
                                      Dim document As New XDocument(xml)
                                      document.Save(part)
                                  End Using
                              End Sub

                    Const packageNs = "http://schemas.openxmlformats.org/package/2006/content-types"
                    Const relationshipsNs = "http://schemas.openxmlformats.org/package/2006/relationships"

                    ' Content types start with defaults for .rels and .xml parts plus overrides
                    ' for the workbook and styles; each worksheet's override is appended inside
                    ' the section loop.
                    Dim content As New XElement(XName.Get("Types", packageNs) _
                        , New XElement(XName.Get("Default", packageNs),
                                       New XAttribute("Extension", "rels"),
                                       New XAttribute("ContentType", "application/vnd.openxmlformats-package.relationships+xml")) _
                        , New XElement(XName.Get("Default", packageNs),
                                       New XAttribute("Extension", "xml"),
                                       New XAttribute("ContentType", "application/xml")) _
                        , New XElement(XName.Get("Override", packageNs),
                                       New XAttribute("PartName", "/xl/workbook.xml"),
                                       New XAttribute("ContentType", "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml")) _
                        , New XElement(XName.Get("Override", packageNs),
                                       New XAttribute("PartName", "/xl/styles.xml"),
                                       New XAttribute("ContentType", "application/vnd.openxmlformats-officedocument.spreadsheetml.styles+xml")))

                    Dim sheets As New XElement(S + "sheets")
                    Dim workbookRels As New XElement(XName.Get("Relationships", relationshipsNs))

                    ' Each section becomes its own worksheet, numbered from 1 in section order.
                    For sectionIndex As Integer = 0 To report.Sections.Count - 1
                        Dim section = report.Sections(sectionIndex)
                        Dim sheetData As New XElement(S + "sheetData")
                        ' The addRow closure captures rowIndex and increments it before use, so
                        ' rows are numbered from 1 on each sheet and the three header rows always
                        ' take rows 1 to 3, matching the frozen pane.
                        Dim rowIndex As Integer = 0
                        ' Appends a row of fixed height with one cell per value, styled by the
                        ' matching rowStyles entry, so rowStyles must be at least as long as
                        ' rowValues. The value at index 2 in row 5 gets reference "C5".
                        Dim addRow = Function(rowValues As Object(), rowStyles As Integer(), rowHeight As Double) As XElement
                                         rowIndex += 1
                                         Dim row As New XElement(S + "row",
                                                        New XAttribute("r", rowIndex),
                                                        New XAttribute("ht", rowHeight.ToString("0.###", CultureInfo.InvariantCulture)),
                                                        New XAttribute("customHeight", 1))
                                         For index As Integer = 0 To rowValues.Length - 1
                                             Dim cell As New XElement(S + "c",
                                                                 New XAttribute("r", Column(index) & rowIndex.ToString(CultureInfo.InvariantCulture)),
                                                                 New XAttribute("s", rowStyles(index)))
                                             Dim value = rowValues(index)
                                             ' Null and DBNull values leave the cell empty but
                                             ' still styled, so fills and borders stay continuous.
                                             If value IsNot Nothing AndAlso Not IsDBNull(value) Then
                                                 ' Numeric values are written as raw
                                                 ' invariant-culture numbers so the cell's number
                                                 ' format applies, and values that are not finite
                                                 ' leave the cell empty. Everything else becomes an
                                                 ' inline string in the report's culture, with
                                                 ' xml:space preserve keeping leading and trailing
                                                 ' spaces.
                                                 If MotorInformeNuevo.EsNumerico(value.GetType()) Then
                                                     If IsFinite(Convert.ToDouble(value, CultureInfo.InvariantCulture)) Then
                                                         cell.Add(New XElement(S + "v", Convert.ToString(value, CultureInfo.InvariantCulture)))
                                                     End If
                                                 Else
                                                     cell.SetAttributeValue("t", "inlineStr")
                                                     cell.Add(New XElement(S + "is", New XElement(S + "t",
                                                               New XAttribute(XNamespace.Xml + "space", "preserve"), Convert.ToString(value, report.Culture))))
                                                 End If
                                             End If
                                             row.Add(cell)
                                         Next
                                         sheetData.Add(row)
                                         Return row
                                     End Function

                        Dim width As Integer
                        Dim height As Double
                        Dim values As Object()
                        Dim rowFormats As Integer()
                        width = section.Fields.Length
                        ' ReDim without Preserve creates fresh arrays, so title-row positions that
                        ' are never set stay Nothing and produce empty cells.
                        ReDim values(width - 1)
                        ReDim rowFormats(width - 1)

                        ' Title row: the section title goes in column A, which is merged across
                        ' the sheet further down. When there is more than one field, "RecMin" goes
                        ' in the last column in the 8-point font.
                        values(0) = section.Title
                        For fieldIndex As Integer = 0 To width - 1
                            ' Font 2 is the 14-point bold steel-blue title font, and border 8 is a
                            ' bottom line only.
                            rowFormats(fieldIndex) = format("#FFFFFF", 2, 0, False, 8)
                        Next
                        If width > 1 Then
                            values(width - 1) = "RecMin"
                            rowFormats(width - 1) = format("#FFFFFF", 3, 0, True, 8)
                        End If

                        ' Allows 17.5 points per title line plus 4, with 22.7 as the floor: one
                        ' line gives 21.5, raised to 22.7, and two lines give 39.
                        height = Math.Max(22.7, section.TitleLines.Length * 17.5 + 4)
                        addRow(values, rowFormats, height)

                        ' Totals row. The last grouping field shows "Total =" in bold white on
                        ' steel blue. Other grouping fields stay empty on white with no borders.
                        ' The remaining fields show their TotalRow value, or nothing if TotalRow
                        ' returns Nothing, on light grey with all four borders.
                        Dim totals = report.TotalRow()
                        For fieldIndex As Integer = 0 To width - 1
                            Dim name = section.Fields(fieldIndex)
                            Dim group = Array.IndexOf(report.Groups, name)
                            Dim total = group >= 0 AndAlso group = report.Groups.Length - 1
                            values(fieldIndex) = If(total, "Total =", If(group >= 0 OrElse totals Is Nothing, Nothing, totals(name)))
                            ' Decimal places come from the column's "Decimales" extended property,
                            ' defaulting to 2 and clamped to 0–15, and select number format 164 +
                            ' decimals. For example 2 gives id 166, written below as "#,##0.00".
                            Dim decimales = Clamp(Convert.ToInt32(If(report.Data.Columns(name).ExtendedProperties("Decimales"), 2), CultureInfo.InvariantCulture), 0, 15)
                            rowFormats(fieldIndex) = format(If(total, "#4682B4", If(group >= 0, "#FFFFFF", "#F5F5F5")),
                                                        If(total, 1, 0), If(group < 0, 164 + decimales, 0), True, If(group >= 0 AndAlso Not total, 0, 15))
                        Next

                        addRow(values, rowFormats, 14.2)

                        ' Heading row: captions use white bold on steel blue with full borders.
                        ' Grouping columns are left aligned and the rest right aligned.
                        For fieldIndex As Integer = 0 To width - 1
                            values(fieldIndex) = IdiomaInformes.TituloMedida(report.Config, section.Fields(fieldIndex), report.Data.Columns(section.Fields(fieldIndex)).Caption)
                            rowFormats(fieldIndex) = format("#4682B4", 1, 0, Not report.Groups.Contains(section.Fields(fieldIndex)), 15)
                        Next

                        ' Height adds 11.25 points per unit of the largest Length among the
                        ' section's headings, plus 4, with 14.2 as the floor. A largest Length of
                        ' 3 gives 37.75.
                        addRow(values, rowFormats, Math.Max(14.2, section.Headings.Max(Function(h) h.Length) * 11.25 + 4))

                        ' Data rows are written in table order. Rows whose TipoFila is "Total" are
                        ' skipped because the totals already appear in row 2.
                        For Each row As DataRow In report.Data.Rows
                            If Convert.ToString(row("TipoFila"), CultureInfo.InvariantCulture) <> "Total" Then

                                For fieldIndex As Integer = 0 To width - 1
                                    Dim name = section.Fields(fieldIndex)
                                    Dim group = Array.IndexOf(report.Groups, name)
                                    ' Numeric grouping columns use format 180 (General) and
                                    ' numeric measures use 164 + decimals. Non-numeric columns use
                                    ' built-in format 0.
                                    Dim number = MotorInformeNuevo.EsNumerico(report.Data.Columns(name).DataType)
                                    values(fieldIndex) = row(name)
                                    Dim decimales = Clamp(Convert.ToInt32(If(report.Data.Columns(name).ExtendedProperties("Decimales"), 2), CultureInfo.InvariantCulture), 0, 15)
                                    ' Border ids are bitmasks matching the border list built in
                                    ' styles: 1 left, 2 right, 4 top, 8 bottom, so 15 is a full
                                    ' box.
                                    Dim borders As Integer = 15
                                    ' With subtotals on, grouping columns draw only lines that
                                    ' outline the group blocks. Top and bottom appear while the
                                    ' row level is at most group + 1, left when the level equals
                                    ' it, and right on the last grouping column. With two groups
                                    ' and a level-1 row, the first column gets 12 Or 1 = 13 and
                                    ' the second 12 Or 2 = 14.
                                    If report.Config.Subtotales AndAlso group >= 0 Then
                                        Dim level As Integer = report.Level(row)
                                        borders = (If(level <= group + 1, 12, 0)) Or (If(level = group + 1, 1, 0)) Or (If(group = report.Groups.Length - 1, 2, 0))
                                    End If
                                    ' Passing group < 0 as the alignment flag right-aligns measure
                                    ' columns and left-aligns grouping columns.
                                    rowFormats(fieldIndex) = format(report.Background(row, name), 0, If(number, If(group >= 0, 180, 164 + decimales), 0), group < 0, borders)
                                Next

                                addRow(values, rowFormats, report.WorkbookRowHeight(graphics, row, section))
                            End If
                        Next

                        ' Column widths convert section widths from points to pixels (96/72),
                        ' divide by 5 and subtract 1, never going below 4. For example 72 points
                        ' gives 96 pixels and a width of 18.2.
                        Dim cols As New XElement(S + "cols")
                        For fieldIndex As Integer = 0 To width - 1
                            cols.Add(New XElement(S + "col",
                                             New XAttribute("min", fieldIndex + 1),
                                             New XAttribute("max", fieldIndex + 1),
                                             New XAttribute("width", Math.Max(4, section.Widths(fieldIndex) * 96 / 72 / 5 - 1).ToString("0.###", CultureInfo.InvariantCulture)),
                                             New XAttribute("customWidth", 1)))
                        Next

                        ' Children follow SpreadsheetML schema order: sheetPr, sheetViews, cols
                        ' and sheetData here, then mergeCells, pageMargins, pageSetup and
                        ' headerFooter appended below. fitToPage makes the later fitToWidth and
                        ' fitToHeight settings apply. The frozen pane keeps rows 1 to 3 visible
                        ' and scrolls from A4.
                        Dim worksheet As New XElement(S + "worksheet",
                                          New XElement(S + "sheetPr", New XElement(S + "pageSetUpPr", New XAttribute("fitToPage", 1))),
                                          New XElement(S + "sheetViews",
                                                       New XElement(S + "sheetView", New XAttribute("workbookViewId", 0),
                                                                    New XElement(S + "pane",
                                                                                 New XAttribute("ySplit", 3),
                                                                                 New XAttribute("topLeftCell", "A4"), New XAttribute("state", "frozen")))),
                                          cols, sheetData)

                        ' The title spans every column except the last, which holds "RecMin"; with
                        ' five fields the merge is A1:D1. With two fields the range would be a
                        ' single cell, so no merge is written.
                        If width > 2 Then
                            worksheet.Add(New XElement(S + "mergeCells", New XAttribute("count", 1),
                                           New XElement(S + "mergeCell", New XAttribute("ref", "A1:" & Column(width - 2) & "1"))))
                        End If

                        ' Margins are in inches: 0.3937 is 1 cm and the footer offset 0.19685 is
                        ' half that. paperSize 8 is A3 and 9 is A4, with A3 used when the larger
                        ' configured page dimension exceeds 35. The page is landscape only when
                        ' width exceeds height, fitted one page wide with unlimited height. In the
                        ' footer, &L opens the left section, ampersands in the note are doubled to
                        ' print literally, and &P and &N give page number and count.
                        worksheet.Add(
                            New XElement(S + "pageMargins",
                                         New XAttribute("left", 0.3937),
                                         New XAttribute("right", 0.3937),
                                         New XAttribute("top", 0.3937),
                                         New XAttribute("bottom", 0.3937),
                                         New XAttribute("header", 0),
                                         New XAttribute("footer", 0.19685)),
                            New XElement(S + "pageSetup",
                                         New XAttribute("paperSize", If(Math.Max(report.Config.AnchoPagina, report.Config.AltoPagina) > 35, 8, 9)),
                                         New XAttribute("orientation", If(report.Config.AnchoPagina > report.Config.AltoPagina, "landscape", "portrait")),
                                         New XAttribute("fitToWidth", 1),
                                         New XAttribute("fitToHeight", 0)),
                            New XElement(S + "headerFooter",
                                         New XElement(S + "oddFooter", "&L" & report.Config.NotaPie.Replace("&", "&&") &
                                                      "     " & IdiomaInformes.Texto(report.Config, "Página ", "Page ") & "&P" & IdiomaInformes.Texto(report.Config, " de ", " of ") & "&N")))

                        ' The 1-based sheet number ties together the part path, the sheet name,
                        ' sheetId and the rIdN relationship linking the workbook's sheet entry to
                        ' its part. The relationship Target is relative to xl/.
                        Dim sheetNumber = (sectionIndex + 1).ToString(CultureInfo.InvariantCulture)
                        Dim path = "worksheets/sheet" & sheetNumber & ".xml"

                        add("xl/" & path, worksheet)
                        sheets.Add(New XElement(S + "sheet",
                                                New XAttribute("name", IdiomaInformes.Texto(report.Config, "Informe ", "Report ") & sheetNumber),
                                                New XAttribute("sheetId", sectionIndex + 1),
                                                New XAttribute(R + "id", "rId" & sheetNumber)))
                        workbookRels.Add(New XElement(XName.Get("Relationship", relationshipsNs),
                                                      New XAttribute("Id", "rId" & sheetNumber),
                                                      New XAttribute("Type", R.NamespaceName & "/worksheet"),
                                                      New XAttribute("Target", path)))
                        content.Add(New XElement(XName.Get("Override", packageNs),
                                                 New XAttribute("PartName", "/xl/" & path),
                                                 New XAttribute("ContentType", "application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml")))
                    Next

                    ' Custom number format ids start at 164, above the built-in ids. Ids 164 to
                    ' 179 are "#,##0" with 0 to 15 decimals and 180 is General, giving the 17
                    ' formats the format calls refer to.
                    Dim numberFormats As New XElement(S + "numFmts", New XAttribute("count", 17))
                    For index As Integer = 0 To 15
                        numberFormats.Add(New XElement(S + "numFmt",
                                                               New XAttribute("numFmtId", 164 + index),
                                                               New XAttribute("formatCode", "#,##0" & If(index > 0, "." & New String("0"c, index), ""))))
                    Next
                    numberFormats.Add(New XElement(S + "numFmt",
                                         New XAttribute("numFmtId", 180),
                                         New XAttribute("formatCode", "General")))

                    ' Font ids used by the format calls, all Arial: 0 is 9-point black, 1 is
                    ' 9-point bold white, 2 is 14-point bold steel blue and 3 is 8-point black.
                    Dim fonts As New XElement(S + "fonts", New XAttribute("count", 4))
                    For index As Integer = 0 To 3
                        Dim font = New XElement(S + "font", New XElement(S + "sz", New XAttribute("val", If(index = 3, 8, If(index = 2, 14, 9)))), New XElement(S + "name", New XAttribute("val", "Arial")), New XElement(S + "color", New XAttribute("rgb", If(index = 2, "FF4682B4", If(index = 1, "FFFFFFFF", "FF000000")))))
                        If index = 1 OrElse index = 2 Then font.Add(New XElement(S + "b"))
                        fonts.Add(font)
                    Next

                    ' Fills 0 and 1 are the none and gray125 patterns. The remaining colors become
                    ' solid fills in the order format registered them, with "#4682B4" written as
                    ' ARGB "FF4682B4". The count uses fills.Count, which includes both
                    ' placeholders.
                    Dim workbookFills As New XElement(S + "fills", New XAttribute("count", fills.Count),
                                                      New XElement(S + "fill", New XElement(S + "patternFill", New XAttribute("patternType", "none"))),
                                                      New XElement(S + "fill", New XElement(S + "patternFill", New XAttribute("patternType", "gray125"))))
                    For Each fill In fills.Skip(2)
                        workbookFills.Add(New XElement(S + "fill",
                                                       New XElement(S + "patternFill",
                                                                    New XAttribute("patternType", "solid"),
                                                                    New XElement(S + "fgColor", New XAttribute("rgb", "FF" & fill.TrimStart("#"c))),
                                                                    New XElement(S + "bgColor", New XAttribute("indexed", 64)))))
                    Next

                    ' Writes all 16 combinations of the bitmask, so border id n draws exactly the
                    ' sides whose bits are set in n; for example 13 gives left, top and bottom.
                    ' Sides are added in the schema order left, right, top, bottom, diagonal.
                    Dim borderSets As New XElement(S + "borders", New XAttribute("count", 16))
                    For border As Integer = 0 To 15
                        Dim definition As New XElement(S + "border")
                        For Each side In {("left", 1), ("right", 2), ("top", 4), ("bottom", 8)}
                            Dim element As New XElement(S + side.Item1)
                            If (border And side.Item2) <> 0 Then
                                element.SetAttributeValue("style", "thin")
                                element.Add(New XElement(S + "color", New XAttribute("rgb", "FF000000")))
                            End If
                            definition.Add(element)
                        Next
                        definition.Add(New XElement(S + "diagonal"))
                        borderSets.Add(definition)
                    Next

                    ' styles.xml must be written after the section loop, because format keeps
                    ' collecting fills and cellXfs records until every sheet is built; the cellXfs
                    ' count is taken from cells.
                    add("xl/styles.xml", New XElement(S + "styleSheet",
                      numberFormats, fonts, workbookFills, borderSets,
                      New XElement(S + "cellStyleXfs", New XAttribute("count", 1), New XElement(S + "xf", New XAttribute("numFmtId", 0), New XAttribute("fontId", 0), New XAttribute("fillId", 0), New XAttribute("borderId", 0))),
                      New XElement(S + "cellXfs", New XAttribute("count", cells.Count), cells),
                      New XElement(S + "cellStyles", New XAttribute("count", 1), New XElement(S + "cellStyle", New XAttribute("name", "Normal"), New XAttribute("xfId", 0), New XAttribute("builtinId", 0)))))

                    ' Declares the r prefix for the relationships namespace used by each sheet's
                    ' r:id attribute.
                    add("xl/workbook.xml", New XElement(S + "workbook", New XAttribute(XNamespace.Xmlns + "r", R), sheets))
                    ' The Id only has to be unique within this part, and "styles" cannot clash
                    ' with the rIdN sheet Ids.
                    workbookRels.Add(New XElement(XName.Get("Relationship", relationshipsNs),
                                                  New XAttribute("Id", "styles"),
                                                  New XAttribute("Type", R.NamespaceName & "/styles"),
                                                  New XAttribute("Target", "styles.xml")))

                    add("xl/_rels/workbook.xml.rels", workbookRels)
                    ' Content types are written after the loop because the per-sheet overrides
                    ' were appended during it. The package relationship in _rels/.rels marks
                    ' xl/workbook.xml as the main document.
                    add("[Content_Types].xml", content)
                    add("_rels/.rels", New XElement(XName.Get("Relationships", relationshipsNs),
                        New XElement(XName.Get("Relationship", relationshipsNs), New XAttribute("Id", "workbook"),
                                     New XAttribute("Type", R.NamespaceName & "/officeDocument"), New XAttribute("Target", "xl/workbook.xml"))))
                End Using

                ' By this point the archive has been disposed and its central directory written,
                ' so the array holds a complete .xlsx file.
                Return stream.ToArray()
            End Using
        End Using

    End Function

End Class
