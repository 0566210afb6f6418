Imports PdfSharp.Drawing

''' <summary>
''' Draws a report page on GDI+ through the XGraphics members that ReportDocument.DrawPage calls,
''' so the preview and the printer get the same page as the PDF (PDFsharp's XGraphics.FromGraphics
''' is only in its GDI build). Text is measured by PDFsharp, as in the PDF, so lines wrap alike.
''' </summary>
Friend NotInheritable Class ReportGdiGraphics
    Implements IDisposable

    Private ReadOnly _graphics As Graphics
    Private ReadOnly _measure As XGraphics

    Public Sub New(graphics As Graphics, size As XSize)
        _graphics = graphics
        ' One world unit is one point; fonts are sized in world units too.
        _graphics.PageUnit = GraphicsUnit.Pixel
        _graphics.ScaleTransform(Math.Max(1, _graphics.DpiX) / 72.0F, Math.Max(1, _graphics.DpiY) / 72.0F)
        _measure = XGraphics.CreateMeasureContext(size, XGraphicsUnit.Point, XPageDirection.Downwards, Nothing)
    End Sub

    Private Shared Function ToColor(color As XColor) As Color
        Return Drawing.Color.FromArgb(CInt(color.A * 255), color.R, color.G, color.B)
    End Function

    Public Function MeasureString(text As String, font As XFont) As XSize
        Return _measure.MeasureString(text, font)
    End Function

    Public Sub DrawRectangle(brush As XSolidBrush, rect As XRect)
        DrawRectangle(brush, rect.X, rect.Y, rect.Width, rect.Height)
    End Sub

    Public Sub DrawRectangle(brush As XSolidBrush, x As Double, y As Double, width As Double, height As Double)
        Using fill As New SolidBrush(ToColor(brush.Color))
            _graphics.FillRectangle(fill, CSng(x), CSng(y), CSng(width), CSng(height))
        End Using
    End Sub

    Public Sub DrawLine(pen As XPen, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
        Using line As New Pen(ToColor(pen.Color), CSng(pen.Width))
            _graphics.DrawLine(line, CSng(x1), CSng(y1), CSng(x2), CSng(y2))
        End Using
    End Sub

    Public Sub DrawString(text As String, font As XFont, brush As XSolidBrush, rect As XRect, format As XStringFormat)
        ' XFontStyleEx and FontStyle share their flag values.
        Using face As New Font(font.FontFamily.Name, CSng(font.Size), CType(CInt(font.Style), FontStyle), GraphicsUnit.Pixel),
              ink As New SolidBrush(ToColor(brush.Color)),
              layout As New StringFormat(StringFormatFlags.NoWrap Or StringFormatFlags.NoClip) With {.Alignment = If(format.Alignment = XStringAlignment.Far, StringAlignment.Far, StringAlignment.Near)}
            _graphics.DrawString(text, face, ink, New RectangleF(CSng(rect.X), CSng(rect.Y), CSng(rect.Width), CSng(rect.Height)), layout)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _measure.Dispose()
    End Sub
End Class
