' Shows rendered report pages in a preview window, with a toolbar and keyboard shortcuts that
' drive a ReportPageCanvas, which holds the page index, zoom and fit mode. Clicks and keys change
' the canvas. The canvas raises ViewChanged, and SyncView then copies its state back into the page
' box, the page count label, the zoom box and the fit buttons. A message filter, active while the
' window is open, turns mouse-wheel messages over the canvas into a zoom around the cursor.
' Printing builds a PrintDocument sized from the configured page dimensions and scales each page
' image to fit the paper, while export choices go to the caller's delegate by format name.
Imports System.Drawing.Printing
Imports QuavaRex.Display

Public Class ReportPreviewWindow
    Inherits Form
    Implements IMessageFilter

    Private ReadOnly _canvas As ReportPageCanvas
    Private ReadOnly _page As New ToolStripTextBox() With {.AutoSize = False, .Width = 42,
                                                           .TextBoxTextAlign = HorizontalAlignment.Center}
    Private ReadOnly _pageCount As New ToolStripLabel()
    Private ReadOnly _zoom As New ToolStripComboBox() With {.AutoSize = False, .Width = 88,
                                                            .DropDownStyle = ComboBoxStyle.DropDown}
    Private ReadOnly _full As New ToolStripButton("Página completa") With {.CheckOnClick = False}
    Private ReadOnly _width As New ToolStripButton("Ancho de página") With {.CheckOnClick = False}
    ''' <summary>
    ''' Set while SyncView writes into the toolbar controls, so that a zoom event raised by writing
    ''' the zoom box text does not feed the rounded percentage back into the canvas.
    ''' </summary>
    Private _syncing As Boolean

    Public ReadOnly Property Canvas As ReportPageCanvas
        Get
            Return _canvas
        End Get
    End Property

    Public Sub New(pages As ReportPages, config As ConfiguracionInformeNuevo, export As Action(Of String, IWin32Window))
        DialogLayout.Begin(Me)

        Text = $"{config.Titulo} · Vista previa"
        Font = New Drawing.Font("Segoe UI", 9.5!)
        StartPosition = FormStartPosition.CenterParent
        Size = New Drawing.Size(1240, 880)
        MinimumSize = New Drawing.Size(960, 620)
        KeyPreview = True

        _canvas = New ReportPageCanvas(pages) With {.Dock = DockStyle.Fill, .Name = "reportCanvas"}

        Dim tool As New ToolStrip() With {.GripStyle = ToolStripGripStyle.Hidden, .Font = Font,
                           .Padding = New Padding(10, 9, 10, 9), .BackColor = Drawing.Color.White,
                           .Renderer = New ToolStripProfessionalRenderer(),
                           .AutoSize = True}

        _full.Text = IdiomaInformes.Texto(config, "Página completa", "Full page")
        _width.Text = IdiomaInformes.Texto(config, "Ancho de página", "Page width")

        Dim printButton As New ToolStripButton(IdiomaInformes.Texto(config, "Imprimir…", "Print…"))
        AddHandler printButton.Click, Sub()
                                          Try
                                              PrintPages(pages, config, Me)
                                          Catch ex As Exception
                                              MessageBox.Show(Me, ReportError.Message(ex), Text,
                                                              MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                          End Try
                                      End Sub
        tool.Items.Add(printButton)

        Dim exportMenu As New ToolStripDropDownButton(IdiomaInformes.Texto(config, "Exportar", "Export"))
        For Each format As String In {"PDF", "Excel (.xlsx)", "CSV", "JSON"}
            ' Each menu item's handler captures this per-iteration copy, so it passes its own
            ' format name to the export delegate.
            Dim f = format
            exportMenu.DropDownItems.Add($"{f}…", Nothing, Sub() export(f, Me))
        Next
        tool.Items.Add(exportMenu)
        tool.Items.Add(New ToolStripSeparator())

        Dim prev = New ToolStripButton("◀")
        Dim nextButton = New ToolStripButton("▶")
        prev.ToolTipText = "Página anterior"
        nextButton.ToolTipText = "Página siguiente"
        ' These buttons are disabled at the first and last page by the ViewChanged handler below.
        AddHandler prev.Click, Sub() _canvas.PageIndex -= 1
        AddHandler nextButton.Click, Sub() _canvas.PageIndex += 1

        tool.Items.Add(prev)
        tool.Items.Add(_page)
        tool.Items.Add(_pageCount)
        tool.Items.Add(nextButton)
        tool.Items.Add(New ToolStripSeparator())
        AddHandler _page.KeyDown, Sub(sender, e)
                                      If e.KeyCode = Keys.Enter Then
                                          Dim pageNumber As Integer
                                          ' The typed number is 1-based and the canvas index is
                                          ' 0-based, so "3" selects index 2; SyncView runs even
                                          ' when parsing fails, which puts the current page number
                                          ' back into the box.
                                          If Integer.TryParse(_page.Text, pageNumber) Then _canvas.PageIndex = pageNumber - 1
                                          SyncView()
                                          e.SuppressKeyPress = True
                                      End If
                                  End Sub

        AddHandler _full.Click, Sub() _canvas.SetFit(ReportPageFit.FullPage)
        AddHandler _width.Click, Sub() _canvas.SetFit(ReportPageFit.PageWidth)
        tool.Items.Add(_full)
        tool.Items.Add(_width)
        tool.Items.Add(New ToolStripSeparator())

        Dim zoomOut = New ToolStripButton("−")
        Dim zoomIn = New ToolStripButton("+")
        ' Each step multiplies or divides by 1.15, so one zoom in followed by one zoom out returns
        ' to the starting zoom, for example 100% to 115% and back.
        AddHandler zoomOut.Click, Sub() _canvas.SetZoom(_canvas.Zoom / 1.15)
        AddHandler zoomIn.Click, Sub() _canvas.SetZoom(_canvas.Zoom * 1.15)

        ' The box uses the DropDown style, so besides these presets the user can type any
        ' percentage and confirm it with Enter.
        _zoom.Items.AddRange({"25%", "50%", "75%", "100%", "125%", "150%", "200%", "300%", "400%"})
        AddHandler _zoom.SelectedIndexChanged, Sub() ApplyZoom()
        AddHandler _zoom.KeyDown, Sub(sender, e)
                                      If e.KeyCode = Keys.Enter Then
                                          ApplyZoom()
                                          e.SuppressKeyPress = True
                                      End If
                                  End Sub
        tool.Items.Add(zoomOut)
        tool.Items.Add(_zoom)
        tool.Items.Add(zoomIn)

        Dim status As New StatusStrip() With {.BackColor = Drawing.Color.White, .Font = Font,
                           .SizingGrip = False}
        status.Items.Add(New ToolStripStatusLabel(
            IdiomaInformes.Texto(config, "Rueda del ratón: acercar / alejar · Barras de desplazamiento: mover la página",
                                 "Mouse wheel: zoom in / out · Scroll bars: move the page")))

        Controls.Add(_canvas)
        Controls.Add(tool)
        Controls.Add(status)

        ' The canvas reports every view change here, which keeps the toolbar text and the enabled
        ' state of the previous and next buttons in step with the canvas.
        AddHandler _canvas.ViewChanged, Sub()
                                            SyncView()
                                            prev.Enabled = _canvas.PageIndex > 0
                                            nextButton.Enabled = _canvas.PageIndex < _canvas.PageCount - 1
                                        End Sub
        ' The fit is applied once the window is shown, when the docked canvas has its laid-out
        ' size.
        AddHandler Shown, Sub() _canvas.SetFit(ReportPageFit.FullPage)
        ' The filter is added on Shown and removed on FormClosed, so wheel handling exists only
        ' while this window is open.
        AddHandler Shown, Sub() Application.AddMessageFilter(Me)
        AddHandler FormClosed, Sub() Application.RemoveMessageFilter(Me)
        AddHandler KeyDown, Sub(sender, e)
                                If e.KeyCode = Keys.Escape Then Close()
                                ' In a single-line If, both statements after Then are conditional,
                                ' so Handled is set only when the key matches.
                                If e.KeyCode = Keys.PageDown Then _canvas.PageIndex += 1 : e.Handled = True
                                If e.KeyCode = Keys.PageUp Then _canvas.PageIndex -= 1 : e.Handled = True
                            End Sub
        ' Fills the toolbar once before the canvas has raised any ViewChanged.
        SyncView()
    End Sub

    Public Function PreFilterMessage(ByRef message As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        ' Passes the message on unless it is the mouse-wheel message, this window is active, and
        ' the cursor is over the canvas.
        If message.Msg <> &H20A OrElse ActiveForm IsNot Me OrElse
           Not _canvas.RectangleToScreen(_canvas.ClientRectangle).Contains(Cursor.Position) Then Return False

        ' The wheel delta sits in the high 16 bits of WParam as an unsigned value.
        Dim delta = CInt((message.WParam.ToInt64() >> 16) And &HFFFF)
        ' Sign-extends the 16-bit delta, so 65416 becomes -120 for one notch toward the user.
        If delta >= 32768 Then delta -= 65536
        ' One notch (±120) scales by 1.15 to the power ±1, and the zoom is anchored at the cursor
        ' position in canvas coordinates.
        _canvas.ZoomAt(_canvas.Zoom * Math.Pow(1.15, delta / 120), _canvas.PointToClient(Cursor.Position))
        ' Returning True consumes the message, so no control receives this wheel event.
        Return True
    End Function

    Private Sub ApplyZoom()
        Dim percent As Double
        ' Accepts "150%" or " 150 " as 1.5, and ignores text that is not a number, is zero or is
        ' negative.
        If Not _syncing AndAlso Double.TryParse(_zoom.Text.Trim.TrimEnd("%"c), percent) AndAlso percent > 0 Then _
            _canvas.SetZoom(percent / 100)
    End Sub

    Private Sub SyncView()
        If _canvas Is Nothing Then Return
        _syncing = True
        _page.Text = (_canvas.PageIndex + 1).ToString()
        _pageCount.Text = $"/ {_canvas.PageCount}"
        ' Shows the zoom rounded to a whole percent, for example 1.3225 becomes "132%".
        _zoom.Text = $"{_canvas.Zoom * 100:0}%"
        _full.Checked = _canvas.Fit = ReportPageFit.FullPage
        _width.Checked = _canvas.Fit = ReportPageFit.PageWidth
        _syncing = False
    End Sub

    ''' <summary>
    ''' Scales the page uniformly by the smaller of the two ratios and centres it. For example,
    ''' bounds of 800×1000 with 21×29.7 cm give a scale of about 33.67, a size of about 707×1000 and
    ''' an x offset of about 46.5.
    ''' </summary>
    Public Shared Function FitPageToBounds(bounds As RectangleF, sizeCm As SizeF) As RectangleF
        Dim scale = Math.Min(bounds.Width / sizeCm.Width, bounds.Height / sizeCm.Height)
        Dim targetWidth = sizeCm.Width * scale
        Dim targetHeight = sizeCm.Height * scale
        Return New RectangleF(bounds.X + (bounds.Width - targetWidth) / 2!,
                              bounds.Y + (bounds.Height - targetHeight) / 2!, targetWidth, targetHeight)
    End Function

    Private Shared Sub PrintPages(pages As ReportPages, config As ConfiguracionInformeNuevo, owner As IWin32Window)
        Using document As New PrintDocument()
            document.DocumentName = config.Titulo
            ' Converts centimetres to hundredths of an inch, the unit PaperSize uses; 21 cm gives
            ' 827 and 29.7 cm gives 1169.
            Dim width = Convert.ToInt32(config.AnchoPagina / 2.54D * 100D)
            Dim height = Convert.ToInt32(config.AltoPagina / 2.54D * 100D)
            ' The paper is always given in portrait dimensions, and the Landscape flag below sets
            ' the orientation when the configured page is wider than it is tall.
            document.DefaultPageSettings.PaperSize = New PaperSize("ReportBLK", Math.Min(width, height), Math.Max(width, height))
            document.DefaultPageSettings.Landscape = width > height
            document.DefaultPageSettings.Margins = New Margins(0, 0, 0, 0)
            document.PrinterSettings.MinimumPage = 1
            ' Limits the dialog's page range to the number of rendered pages.
            document.PrinterSettings.MaximumPage = pages.Images.Count
            document.PrinterSettings.FromPage = 1
            document.PrinterSettings.ToPage = pages.Images.Count

            Dim pageIndex As Integer = 0
            Dim endPageIndex As Integer = pages.Images.Count - 1
            AddHandler document.BeginPrint, Sub()
                                                ' Runs at the start of each print job and converts
                                                ' the 1-based range chosen in the dialog into
                                                ' 0-based image indices, or uses all pages when no
                                                ' range was chosen.
                                                pageIndex = If(document.PrinterSettings.PrintRange = PrintRange.SomePages,
                                                               document.PrinterSettings.FromPage - 1, 0)
                                                endPageIndex = If(document.PrinterSettings.PrintRange = PrintRange.SomePages,
                                                                  document.PrinterSettings.ToPage - 1, pages.Images.Count - 1)
                                            End Sub
            AddHandler document.PrintPage, Sub(sender, e)
                                               ' Shifts the rectangle back by the hard margins,
                                               ' because the Graphics origin sits at the
                                               ' printable-area corner rather than at the paper
                                               ' edge.
                                               Dim bounds = New RectangleF(e.PageBounds.X - e.PageSettings.HardMarginX,
                                                                           e.PageBounds.Y - e.PageSettings.HardMarginY,
                                                                           e.PageBounds.Width, e.PageBounds.Height)
                                               e.Graphics.DrawImage(pages.Images(pageIndex), FitPageToBounds(bounds, pages.SizeCm))
                                               pageIndex += 1
                                               ' Continues while the next index is within both the
                                               ' chosen end and the image count; for pages 2–3, it
                                               ' prints indices 1 and 2 and then stops at 3.
                                               e.HasMorePages = pageIndex <= Math.Min(endPageIndex, pages.Images.Count - 1)
                                           End Sub

            Using dialog As New PrintDialog()
                dialog.Document = document
                dialog.AllowSomePages = True
                dialog.UseEXDialog = True
                ' Printing starts only if the user confirms the dialog.
                If dialog.ShowDialog(owner) = DialogResult.OK Then document.Print()
            End Using
        End Using
    End Sub

End Class
