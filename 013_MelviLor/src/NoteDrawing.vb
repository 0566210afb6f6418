' Renders a note with GDI+, either straight onto a caller's Graphics or into a new transparent
' bitmap. FontFor and Layout are shared by both paths. CreateBitmap measures the note on a
' throwaway 1×1 surface to size its bitmap, then calls Draw, which repeats the font and format
' setup and measures the text again. Both paths add MeasureTrailingSpaces to the typographic
' format, so trailing blanks count in the measured width.
Option Strict On
Option Explicit On
Option Infer Off

Imports GarmeRen

''' <summary>Рисование заметки средствами GDI+: текст и необязательный контур с фоном.</summary>
Public NotInheritable Class NoteDrawing
    ''' <summary>
    ''' Bold and Italic are OR-ed onto Regular, so setting both gives a bold italic font. A blank or
    ''' whitespace family falls back to Arial. The size is passed through Clamp with bounds 1 and
    ''' 512 and is taken in pixels, not points.
    ''' </summary>
    Private Shared Function FontFor(ByVal note As NoteEntity) As Font
        Dim style As FontStyle = FontStyle.Regular
        If note.Bold Then style = style Or FontStyle.Bold
        If note.Italic Then style = style Or FontStyle.Italic
        Return New Font(If(String.IsNullOrWhiteSpace(note.FontFamily), "Arial", note.FontFamily),
                        CSng(Clamp(note.FontSize, 1.0, 512.0)), style, GraphicsUnit.Pixel)
    End Function

    ''' <summary>
    ''' Returns the size the note occupies including its outline. Text is measured with width
    ''' Integer.MaxValue, so only explicit line breaks wrap it. Padding is the larger of 4 and 30%
    ''' of the font size, so 20 px gives 6. A circle gets the text box's diagonal plus both paddings
    ''' so that the box's corners fall inside it: 30×40 text gives 50 + 12 = 62 square. Other
    ''' outlines add the padding on each side.
    ''' </summary>
    Private Shared Function Layout(ByVal graphics As Graphics, ByVal note As NoteEntity,
                                   ByVal font As Font, ByVal format As StringFormat) As SizeF
        Dim textSize As SizeF = graphics.MeasureString(note.Text, font, Integer.MaxValue, format)
        If note.Outline = NoteOutline.None Then Return textSize
        Dim padding As Single = CSng(Math.Max(4.0, font.Size * 0.3))
        If note.Outline = NoteOutline.Circle Then
            Dim diameter As Single = CSng(Math.Sqrt(textSize.Width * textSize.Width + textSize.Height * textSize.Height) + 2.0F * padding)
            Return New SizeF(diameter, diameter)
        End If
        Return New SizeF(textSize.Width + 2.0F * padding, textSize.Height + 2.0F * padding)
    End Function

    ''' <summary>
    ''' Рисует заметку в точке опоры <paramref name="position"/>. Фон заливается цветом
    ''' <see cref="NoteEntity.BackgroundArgb"/>, у неактивной заметки — с прозрачностью;
    ''' чернила задают цвет текста и контура.
    ''' </summary>
    Public Shared Sub Draw(ByVal graphics As Graphics, ByVal note As NoteEntity,
                           ByVal position As PointF, ByVal ink As Color, Optional ByVal active As Boolean = True)
        Using noteFont As Font = FontFor(note)
            Using format As New StringFormat(StringFormat.GenericTypographic)
                Using textBrush As New SolidBrush(ink)
                    format.FormatFlags = format.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
                    ' Without an outline the text is drawn at the anchor itself, with no
                    ' background and no centring.
                    If note.Outline = NoteOutline.None Then
                        graphics.DrawString(note.Text, noteFont, textBrush, position, format)
                        Return
                    End If
                    Dim size As SizeF = Layout(graphics, note, noteFont, format)
                    ' The 1-pixel shift keeps the left and top of the 1.5-pixel outline inside a
                    ' bitmap whose origin is the anchor. CreateBitmap adds 3 pixels to cover both
                    ' sides.
                    Dim bounds As New RectangleF(position.X + 1.0F, position.Y + 1.0F, size.Width, size.Height)
                    Using path As New Drawing2D.GraphicsPath()
                        Select Case note.Outline
                            Case NoteOutline.Circle
                                path.AddEllipse(bounds)
                            Case NoteOutline.Rounded
                                ' AddArc takes the ellipse's box, so corner is a diameter. It is
                                ' at most 24 and never more than half the shorter side, so
                                ' opposite arcs cannot overlap. The arcs run clockwise from the
                                ' top-left, consecutive arcs are joined by straight edges, and
                                ' CloseFigure closes the last one back to the first.
                                Dim corner As Single = Math.Min(24.0F, Math.Min(bounds.Width, bounds.Height) / 2.0F)
                                path.AddArc(bounds.Left, bounds.Top, corner, corner, 180.0F, 90.0F)
                                path.AddArc(bounds.Right - corner, bounds.Top, corner, corner, 270.0F, 90.0F)
                                path.AddArc(bounds.Right - corner, bounds.Bottom - corner, corner, corner, 0.0F, 90.0F)
                                path.AddArc(bounds.Left, bounds.Bottom - corner, corner, corner, 90.0F, 90.0F)
                                path.CloseFigure()
                            ' Rectangle and any other outline value use the plain bounds.
                            Case Else
                                path.AddRectangle(bounds)
                        End Select
                        ' The caller's smoothing mode is saved and restored in Finally, so
                        ' antialiasing applies only to the fill and the outline.
                        Dim previous As Drawing2D.SmoothingMode = graphics.SmoothingMode
                        graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
                        Try
                            Dim fill As Color = Color.FromArgb(note.BackgroundArgb)
                            ' An inactive note keeps its colour but scales its alpha to 35%, so
                            ' 255 becomes 89. A fully transparent fill is skipped, while the
                            ' outline is still drawn in ink.
                            If Not active Then fill = Color.FromArgb(CInt(fill.A * 0.35), fill)
                            If fill.A > 0 Then
                                Using background As New SolidBrush(fill)
                                    graphics.FillPath(background, path)
                                End Using
                            End If
                            Using outline As New Pen(ink, 1.5F)
                                graphics.DrawPath(outline, path)
                            End Using
                        Finally
                            graphics.SmoothingMode = previous
                        End Try
                    End Using
                    ' The text is measured again without padding and centred in bounds, so inside
                    ' a circle it sits on the circle's centre.
                    Dim textSize As SizeF = graphics.MeasureString(note.Text, noteFont, Integer.MaxValue, format)
                    graphics.DrawString(note.Text, noteFont, textBrush,
                                        New PointF(bounds.Left + (bounds.Width - textSize.Width) / 2.0F,
                                                   bounds.Top + (bounds.Height - textSize.Height) / 2.0F), format)
                End Using
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Растрирует одну заметку на прозрачном фоне.
    ''' </summary>
    Public Shared Function CreateBitmap(ByVal note As NoteEntity, ByVal ink As Color,
                                        Optional ByVal active As Boolean = True) As Bitmap
        Dim size As SizeF
        ' MeasureString needs a Graphics, so a 1×1 bitmap supplies one only for measuring.
        Using placeholder As New Bitmap(1, 1)
            Using measure As Graphics = Graphics.FromImage(placeholder)
                Using noteFont As Font = FontFor(note)
                    Using format As New StringFormat(StringFormat.GenericTypographic)
                        format.FormatFlags = format.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
                        size = Layout(measure, note, noteFont, format)
                    End Using
                End Using
            End Using
        End Using
        ' Width and height are rounded up and 3 is added: 1 for the shift in Draw and room for the
        ' pen on the far side, so 62.4 becomes 63 + 3 = 66. Math.Max keeps at least 1 pixel for an
        ' empty measure. The caller owns the returned bitmap and must dispose it.
        Dim result As New Bitmap(Math.Max(1, CInt(Math.Ceiling(size.Width)) + 3),
                                 Math.Max(1, CInt(Math.Ceiling(size.Height)) + 3),
                                 Imaging.PixelFormat.Format32bppArgb)
        Using canvas As Graphics = Graphics.FromImage(result)
            canvas.Clear(Color.Transparent)
            canvas.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
            ' Drawing at the origin puts the shape's box at (1,1).
            Draw(canvas, note, PointF.Empty, ink, active)
        End Using
        Return result
    End Function
End Class
