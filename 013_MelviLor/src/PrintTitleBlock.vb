' Lays out and paints a title block for printing. Bounds sizes the block from SizeIndex and
' anchors it to the bottom-right corner of the given area, and Draw fills that rectangle. The
' block is a square logo cell on the left, whose side equals the block height, with three equal
' rows to its right. The rows hold the company, the title, and a bottom row split into a scale
' cell and a free-text cell. All lengths come from millimetres at 96 units per inch, and fonts and
' margins scale with the block height.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Globalization
Imports RMFreeCore.Localization

''' <summary>Основная надпись печати: слева — логотип, справа сверху — наименование
''' организации, ниже — название чертежа, внизу — масштаб и произвольная ячейка.
''' Размещается в правом нижнем углу области, отступы — 2 мм.</summary>
Public NotInheritable Class PrintTitleBlock
    ''' <summary>Индекс типового размера 0..2 (100×20, 140×28, 180×36 мм).</summary>
    Public Property SizeIndex As Integer = 1
    Public Property Enabled As Boolean
    Public Property Company As String = ""
    Public Property Title As String = ""
    Public Property FreeText As String = ""
    Public Property LogoPath As String = ""
    ''' <summary>Текст масштаба, выводимый, если фактический масштаб не передан.</summary>
    Public Property ScaleText As String = ""

    ''' <summary>
    ''' Preset sizes are width and height in millimetres, converted at 96/25.4 units per millimetre,
    ''' and the index is passed through Clamp with bounds 0 and 2. fit never exceeds 1, so the block
    ''' only shrinks and keeps its aspect ratio. Index 1 is about 529×106, so in an area 400 wide
    ''' and tall enough, fit is about 0.756.
    ''' </summary>
    Public Function Bounds(ByVal area As RectangleF) As RectangleF
        Dim sizes As Double()() = New Double()() {New Double() {100, 140, 180}, New Double() {20, 28, 36}}
        Dim index As Integer = Clamp(SizeIndex, 0, 2)
        Dim width As Double = sizes(0)(index) * 3.7795275590551185
        Dim height As Double = sizes(1)(index) * 3.7795275590551185
        Dim fit As Double = Math.Min(1.0, Math.Min(area.Width / width, area.Height / height))
        width *= fit
        height *= fit
        Return New RectangleF(CSng(area.Right - width), CSng(area.Bottom - height), CSng(width), CSng(height))
    End Function

    Public Sub Draw(ByVal g As Graphics, ByVal bounds As RectangleF,
                    Optional ByVal actualScale As Double? = Nothing)
        If Not Enabled Then Return
        Dim mm As Double = 3.7795275590551185
        ' Text sizes are scaled against a 30 mm reference height, so a 28 mm block uses 0.933 of
        ' the nominal 10 and 8 point fonts. metric is the block height and also the width of the
        ' square logo cell, and each row is a third of the height. right is 32% of the width left
        ' after the logo cell and holds the scale.
        Dim scale As Single = bounds.Height / CSng(30 * mm), metric As Single = bounds.Height, row As Single = bounds.Height / 3.0F
        Dim split As Single = bounds.Left + metric, right As Single = (bounds.Width - metric) * 0.32F
        Using linePen As New Pen(Color.Black, 0.7F)
            Using companyFont As New Font("Arial", 10 * scale, FontStyle.Bold)
                Using titleFont As New Font("Arial", 10 * scale)
                    Using smallFont As New Font("Arial", 8 * scale)
                        Using format As New StringFormat With {.LineAlignment = StringAlignment.Center, .Trimming = StringTrimming.EllipsisCharacter}
                            ' The white fill covers whatever was drawn under the block before the
                            ' grid lines go on.
                            g.FillRectangle(Brushes.White, bounds)
                            g.DrawRectangle(linePen, bounds.X, bounds.Y, bounds.Width, bounds.Height)
                            g.DrawLine(linePen, split, bounds.Top, split, bounds.Bottom)
                            For index As Integer = 1 To 2
                                g.DrawLine(linePen, split, bounds.Top + index * row, bounds.Right, bounds.Top + index * row)
                            Next
                            g.DrawLine(linePen, split + right, bounds.Top + 2 * row, split + right, bounds.Bottom)
                            ' Each text cell is inset by a 2 mm margin scaled like the fonts. Text
                            ' is vertically centred and trimmed with an ellipsis rather than
                            ' overflowing its cell.
                            Dim margin As Single = CSng(2 * mm * scale)
                            Dim companyArea As New RectangleF(split + margin, bounds.Top, bounds.Width - metric - 2 * margin, row)
                            Dim titleArea As New RectangleF(companyArea.X, bounds.Top + row, companyArea.Width, row)
                            Dim smallArea As New RectangleF(companyArea.X, bounds.Top + 2 * row, right - 2 * margin, row)
                            Dim freeArea As New RectangleF(split + right + margin, smallArea.Top, bounds.Width - metric - right - 2 * margin, row)
                            ' If guards against properties that were set to Nothing.
                            g.DrawString(If(Company, ""), companyFont, Brushes.Black, companyArea, format)
                            g.DrawString(If(Title, ""), titleFont, Brushes.Black, titleArea, format)
                            Dim footerText As String
                            ' A passed scale is formatted with up to six decimals in the current
                            ' culture and handed to the localized footer text. Otherwise ScaleText
                            ' is shown.
                            If actualScale.HasValue Then
                                footerText = LocalizationService.T("TechnicalPrint", "Footer", actualScale.Value.ToString("0.######", CultureInfo.CurrentCulture))
                            Else
                                footerText = If(ScaleText, "")
                            End If
                            g.DrawString(footerText, smallFont, Brushes.Black, smallArea, format)
                            g.DrawString(If(FreeText, ""), smallFont, Brushes.Black, freeArea, format)
                            ' The logo is loaded from disk on every call, scaled uniformly to fit
                            ' the logo cell, then centred. Image.FromFile throws if the file is
                            ' missing or is not an image, and by then the text has already been
                            ' drawn.
                            If Not String.IsNullOrWhiteSpace(LogoPath) Then
                                Using logo As Image = Image.FromFile(LogoPath)
                                    Dim logoArea As New RectangleF(bounds.Left + margin, bounds.Top + margin, metric - 2 * margin, bounds.Height - 2 * margin)
                                    Dim fit As Single = Math.Min(logoArea.Width / logo.Width, logoArea.Height / logo.Height), width As Single = logo.Width * fit, height As Single = logo.Height * fit
                                    g.DrawImage(logo, logoArea.X + (logoArea.Width - width) / 2, logoArea.Y + (logoArea.Height - height) / 2, width, height)
                                End Using
                            End If
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Sub
End Class
