''' <summary>
''' Draws a floating panel near the lower-left corner of the given bounds, listing the lines from a
''' PolylineDrawingInformation. The first line is bold as a title. Colours follow the dark flag. The
''' panel is sized from the measured text and clamped to the bounds.
''' </summary>
Public Class PolylinePreviewRenderer

    ' Pinta un recuadro flotante con la información del tramo.
    Public Shared Sub DrawInformation(g As Graphics,
                                      bounds As Rectangle,
                                      information As PolylineDrawingInformation,
                                      dark As Boolean)
        If information Is Nothing Then Return
        ' Areas smaller than 60 by 50 pixels get no panel.
        If bounds.Width < 60 OrElse bounds.Height < 50 Then Return

        Dim lines = information.GetLines()

        Using bodyFont As New Font("Segoe UI", 9.0F)
            Using titleFont As New Font("Segoe UI", 9.0F, FontStyle.Bold)

                ' Every line is measured with the bold title font, so body lines always fit, plus
                ' 24 pixels of padding.
                Dim width = CInt(Math.Ceiling(lines.Max(Function(line) g.MeasureString(line, titleFont).Width))) + 24
                ' The width is capped at the bounds width minus 24, so the panel keeps its 12 px
                ' margin; longer text is trimmed with an ellipsis.
                width = Math.Min(width, bounds.Width - 24)
                ' Each row is the font height plus 5, but at least 21; e.g. font height 14 gives
                ' 19, raised to 21.
                Dim lineHeight = Math.Max(21, CInt(Math.Ceiling(bodyFont.GetHeight(g))) + 5)
                ' Height is rows times row height plus 16 for padding; three rows of 21 give 79.
                Dim height = lineHeight * lines.Length + 16
                ' The panel sits 12 px from the bottom, but never higher than 12 px below the top,
                ' so a tall panel stays top-aligned and may overflow the bottom.
                Dim rect As New Rectangle(bounds.Left + 12, Math.Max(bounds.Top + 12, bounds.Bottom - height - 12), width, height)

                Using fill As New SolidBrush(If(dark,
                                              Color.FromArgb(240, 30, 36, 46),
                                              Color.FromArgb(242, 248, 251, 255)))
                    Using border As New Pen(If(dark, Color.SlateGray, Color.LightSteelBlue))
                        Using accent As New SolidBrush(Color.DodgerBlue)
                            g.FillRectangle(fill, rect)
                            g.DrawRectangle(border, rect)
                            ' Draws a 3 px accent strip on the panel's left edge.
                            g.FillRectangle(accent, rect.X, rect.Y, 3, rect.Height)
                        End Using
                    End Using
                End Using

                ' The graphics state is saved and restored in Finally, so the text rendering hint
                ' does not leak to the caller's later drawing.
                Dim state = g.Save()
                Try
                    g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
                    Using textBrush As New SolidBrush(If(dark, Color.WhiteSmoke, Color.FromArgb(25, 40, 60)))
                        Using format As New StringFormat With {.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.LineLimit, .Trimming = StringTrimming.EllipsisCharacter, .LineAlignment = StringAlignment.Center}
                            For i = 0 To lines.Length - 1
                                ' Each line gets its own row rectangle, inset 10 px left and 6 px
                                ' from the top, vertically centered by the format.
                                g.DrawString(lines(i), If(i = 0, titleFont, bodyFont), textBrush,
                                             New RectangleF(rect.X + 10, rect.Y + 6 + i * lineHeight, rect.Width - 18, lineHeight),
                                             format)
                            Next
                        End Using
                    End Using
                Finally
                    g.Restore(state)
                End Try
            End Using
        End Using
    End Sub

    Public Sub Draw(g As Graphics,
                 vertices As List(Of PointF),
                 snap As SnapResult)
        ' Obsoleto: el punto temporal ya lo dibuja el manipulador activo.
    End Sub

End Class
