' Rebuilds the report form's whole window in code. Designer controls that hold the report settings
' are detached and kept, everything else is disposed, and new cards, tables and a bottom action
' bar are built around the kept controls. BuildNodeLayout also wires the handlers through which
' later events reach the other methods: resizing the grade list panel calls LayoutElementRows,
' which places the rows in _elements by hand, and the paper card's preset, orientation and size
' controls call SetPaperPreset and the paper handlers. SetPaperPreset uses the shared
' _paperUpdating flag while it writes width and height.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text.Json.Nodes
Imports System.Xml.Serialization
Imports QuavaRex.Display

Partial Public Class ParallelBlockReportForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the whole form and must keep every control in the movable list alive. They are
    ''' reparented into the new layout, while all other existing top-level controls are thrown away.
    ''' </summary>
    Private Sub BuildNodeLayout()
        SuspendLayout()
        Dim movable As New List(Of Control) From {Tituloinf, notapie, campopeso8, Button4, Button5, gjson, gjson1, envia_csv, mensa, nosub, campovol, cuantosele, panelele, usofactor}
        movable.AddRange(GroupFields()) : movable.AddRange(GroupTitles())
        movable.AddRange(GroupOrders()) : movable.AddRange(GroupChecks())
        ' Detaching the kept controls first matters, because disposing a container also disposes
        ' its children. Without this step the loop below would destroy controls that are reused
        ' later in this method.
        For Each c In movable : c.Parent?.Controls.Remove(c) : Next
        Dim old() As Control = Controls.Cast(Of Control)().ToArray()
        For Each c In old : c.Dispose() : Next
        Controls.Clear()

        Font = New Font("Segoe UI", 9.5F)
        BackColor = Color.FromArgb(243, 246, 250)
        ForeColor = Ink
        ' Assigned directly so the reused controls use the new form font even if an earlier font
        ' was set on them.
        For Each c In movable : c.Font = Font : Next
        Text = TextOf("Informe de bloques activos · ReportBLK", "Active block report · ReportBLK")
        FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
        MaximizeBox = True
        StartPosition = FormStartPosition.CenterParent
        MinimumSize = New Size(1040, 680)
        Dim work = Screen.FromPoint(Cursor.Position).WorkingArea
        ' Fits the window to the screen under the cursor, leaving 60 px of width and 90 px of
        ' height spare. On a 1920×1040 working area this gives 1240×860, and on a 1366×728 area it
        ' gives 1240×638.
        ClientSize = New Size(Math.Min(1240, work.Width - 60), Math.Min(860, work.Height - 90))

        ' The bottom bar has a fill column for the template controls and two auto-sized columns
        ' for Close and Generate. Its first row is a fixed 48 px button row, and the second row
        ' holds the status label spanning all three columns.
        Dim bottomBar As New TableLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 94, .ColumnCount = 3, .RowCount = 2, .Padding = New Padding(20, 12, 20, 8), .BackColor = Color.White}
        bottomBar.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        bottomBar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        bottomBar.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        bottomBar.RowStyles.Add(New RowStyle(SizeType.Absolute, 48.0F))
        bottomBar.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        Dim templateBar As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False, .Margin = New Padding(0)}
        BuildTemplateControls(templateBar)
        _apiButton = Secondary(TextOf("Enviar a… ▾", "Send to… ▾"))
        _apiButton.Name = "apiMenu"
        Dim apiMenu As New ContextMenuStrip(components)
        ' Each menu item passes a fixed index, 0, 1 or 2, to OpenExchange. Reordering these items
        ' changes which exchange each label opens.
        apiMenu.Items.Add("Atalaya · CALCULADO", Nothing, Sub() OpenExchange(0))
        apiMenu.Items.Add("Atalaya · EXPLOTADO", Nothing, Sub() OpenExchange(1))
        apiMenu.Items.Add("MINETRACK", Nothing, Sub() OpenExchange(2))
        ' The menu is shown just below the button's bottom-left corner.
        AddHandler _apiButton.Click, Sub() apiMenu.Show(_apiButton, New Point(0, _apiButton.Height))
        templateBar.Controls.Add(_apiButton)
        mensa.Visible = True : mensa.AutoSize = False : mensa.Dock = DockStyle.Fill : mensa.ForeColor = Muted : mensa.AutoEllipsis = True
        mensa.TextAlign = ContentAlignment.MiddleLeft : mensa.Text = ""
        bottomBar.Controls.Add(mensa, 0, 1)
        bottomBar.SetColumnSpan(mensa, 3)
        bottomBar.Controls.Add(templateBar, 0, 0)
        Button4.Text = TextOf("Cerrar", "Close") : Button4.AutoSize = False : Button4.Size = New Size(92, 38) : Button4.Image = Nothing
        Button4.FlatStyle = FlatStyle.Flat : Button4.FlatAppearance.BorderColor = Color.FromArgb(210, 219, 230) : Button4.Margin = New Padding(0, 0, 12, 0)
        bottomBar.Controls.Add(Button4, 1, 0)
        Button5.Text = TextOf("Generar informe", "Generate report") : Button5.AutoSize = False : Button5.Size = New Size(174, 38) : Button5.Image = Nothing
        Button5.FlatStyle = FlatStyle.Flat : Button5.FlatAppearance.BorderSize = 0 : Button5.BackColor = Accent : Button5.ForeColor = Color.White
        Button5.UseVisualStyleBackColor = False : Button5.Margin = New Padding(0)
        bottomBar.Controls.Add(Button5, 2, 0)
        ' Enter triggers Generate report and Esc triggers Close.
        AcceptButton = Button5 : CancelButton = Button4

        Dim scroller As New Panel With {.Dock = DockStyle.Fill, .AutoScroll = True, .Padding = New Padding(20, 12, 20, 16)}
        ' The root table is not docked. Its size is set by hand from the scroller, so it can grow
        ' larger than the visible area and make the scroller show scrollbars. Its location matches
        ' the scroller's left and top padding.
        Dim root As New TableLayoutPanel With {.ColumnCount = 2, .RowCount = 4, .Location = New Point(20, 12), .Margin = New Padding(0)}
        root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 44.0F)) : root.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 56.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 65.0F)) : root.RowStyles.Add(New RowStyle(SizeType.Absolute, 120.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F)) : root.RowStyles.Add(New RowStyle(SizeType.Absolute, 112.0F))

        Dim head As New Panel With {.Dock = DockStyle.Fill}
        head.Controls.Add(New Label With {.Text = TextOf("Informe de bloques", "Block report"), .Font = New Font("Segoe UI", 18.0F, FontStyle.Bold), .AutoSize = True, .Location = New Point(0, 0), .ForeColor = Ink})
        ' The origin part is added only when it differs from the source name, which avoids showing
        ' the same text twice.
        head.Controls.Add(New Label With {.Text = _source.Name & "  ·  " & _source.Count.ToString("N0") & TextOf(" bloques activos", " active blocks") & If(_source.Origin = _source.Name, "", "  ·  " & _source.Origin), .AutoEllipsis = True, .Dock = DockStyle.Bottom, .Height = 26, .ForeColor = Muted})
        root.Controls.Add(head, 0, 0) : root.SetColumnSpan(head, 2)

        Dim calc As New ReportCard(TextOf("Cálculo", "Calculation")) With {.Dock = DockStyle.Fill, .Margin = New Padding(0, 0, 0, 12)}
        Dim calcBody As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False}
        campopeso8.Width = 210 : calcBody.Controls.Add(FieldBlock(TextOf("Campo de peso", "Weight field"), campopeso8))
        usofactor.Visible = True : usofactor.AutoSize = True : usofactor.Text = TextOf("Aplicar factor de volumen", "Apply volume factor") : usofactor.Margin = New Padding(0, 1, 0, 5)
        Dim factorWrap As New FlowLayoutPanel With {.FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoSize = True, .Margin = New Padding(0, 0, 28, 0)}
        factorWrap.Controls.Add(usofactor) : _factor.Width = 190 : _factor.Margin = New Padding(0) : factorWrap.Controls.Add(_factor)
        calcBody.Controls.Add(factorWrap)
        campovol.AutoSize = True : campovol.Text = TextOf("Imprimir volumen", "Print volume") : campovol.Margin = New Padding(0, 22, 0, 0) : calcBody.Controls.Add(campovol)
        AddHandler usofactor.CheckedChanged, Sub() usofactor_CheckedChanged()
        ' The factor box starts disabled whatever usofactor's state is. After that it changes only
        ' through the usofactor CheckedChanged handler wired above.
        _factor.Enabled = False : calc.Body.Controls.Add(calcBody)
        root.Controls.Add(calc, 0, 1) : root.SetColumnSpan(calc, 2)

        Dim groups As New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 2, .ColumnCount = 1, .Margin = New Padding(0, 0, 12, 0)}
        groups.RowStyles.Add(New RowStyle(SizeType.Absolute, 276.0F)) : groups.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Dim grp As New ReportCard(TextOf("Agrupación y subtotales", "Groups and subtotals")) With {.Dock = DockStyle.Fill, .Margin = New Padding(0, 0, 0, 12)}
        Dim groupLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 7}
        groupLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 28.0F)) : groupLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45.0F))
        groupLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35.0F)) : groupLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110.0F))
        groupLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0F))
        groupLayout.Controls.Add(LabelFor(TextOf("Campo", "Field")), 1, 0) : groupLayout.Controls.Add(LabelFor(TextOf("Título", "Title")), 2, 0) : groupLayout.Controls.Add(LabelFor(TextOf("Orden", "Order")), 3, 0)
        ' There are exactly five group rows. Row 0 holds the column headers, so group i goes into
        ' table row i + 1.
        For i = 0 To 4
            groupLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 33.0F))
            Dim check = GroupChecks()(i) : check.Text = "" : check.AutoSize = True : check.Anchor = AnchorStyles.Left : check.Margin = New Padding(1, 4, 0, 0) : groupLayout.Controls.Add(check, 0, i + 1)
            ' The DirectCast makes the array literal's element type Control, so the field, title
            ' and order controls can share one loop.
            For Each ctl In {DirectCast(GroupFields()(i), Control), GroupTitles()(i), GroupOrders()(i)}
                ctl.Dock = DockStyle.Fill : ctl.Margin = New Padding(0, 2, 6, 2)
            Next
            groupLayout.Controls.Add(GroupFields()(i), 1, i + 1) : groupLayout.Controls.Add(GroupTitles()(i), 2, i + 1) : groupLayout.Controls.Add(GroupOrders()(i), 3, i + 1)
        Next
        nosub.Text = TextOf("Omitir subtotales", "Omit subtotals") : nosub.AutoSize = True : nosub.Margin = New Padding(0, 10, 0, 0)
        ' Row 6 holds the omit-subtotals box across all four columns. No row style is added for
        ' it, so it uses the table's default row sizing.
        groupLayout.Controls.Add(nosub, 0, 6) : groupLayout.SetColumnSpan(nosub, 4)
        grp.Body.Controls.Add(groupLayout)
        groups.Controls.Add(grp, 0, 0)
        groups.Controls.Add(BuildPaperCard(), 0, 1)
        root.Controls.Add(groups, 0, 2)

        Dim leyes As New ReportCard(TextOf("Campos de ley", "Grade fields")) With {.Dock = DockStyle.Fill, .Margin = New Padding(0)}
        Dim gradeLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3}
        gradeLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F)) : gradeLayout.RowStyles.Add(New RowStyle(SizeType.Absolute, 26.0F)) : gradeLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        Dim countRow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False}
        countRow.Controls.Add(New Label With {.Text = TextOf("Número de leyes", "Grade count"), .AutoSize = True, .Margin = New Padding(0, 5, 12, 0), .ForeColor = Muted}) : cuantosele.Width = 76 : cuantosele.Margin = New Padding(0) : countRow.Controls.Add(cuantosele)
        gradeLayout.Controls.Add(countRow, 0, 0)
        ' The header columns are 32 px, 46 %, 54 % and 83 px. LayoutElementRows sizes each grade
        ' row's controls with the same 46/54 split so they line up under these headers.
        Dim gridHead As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 4, .BackColor = Color.FromArgb(246, 248, 251)}
        gridHead.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 32.0F)) : gridHead.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 46.0F))
        gridHead.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 54.0F)) : gridHead.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 83.0F))
        gridHead.Controls.Add(LabelFor(TextOf("Campo", "Field")), 1, 0) : gridHead.Controls.Add(LabelFor(TextOf("Título", "Title")), 2, 0) : gridHead.Controls.Add(LabelFor(TextOf("Dec.", "Dec.")), 3, 0)
        gradeLayout.Controls.Add(gridHead, 0, 1)
        panelele.Dock = DockStyle.Fill : panelele.AutoScroll = True : panelele.BackColor = Color.White
        gradeLayout.Controls.Add(panelele, 0, 2)
        leyes.Body.Controls.Add(gradeLayout)
        root.Controls.Add(leyes, 1, 2)
        ' The grade rows are positioned by hand, so they must be laid out again whenever the list
        ' panel changes size.
        AddHandler panelele.Resize, Sub() LayoutElementRows()

        Dim extras As New ReportCard(TextOf("Presentación", "Presentation")) With {.Dock = DockStyle.Fill, .Margin = New Padding(0, 12, 0, 0)}
        Dim extraGrid As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 4, .RowCount = 1}
        extraGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 56.0F)) : extraGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55.0F))
        extraGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 90.0F)) : extraGrid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45.0F))
        extraGrid.Controls.Add(LabelFor(TextOf("Título", "Title")), 0, 0) : Tituloinf.Dock = DockStyle.Fill : Tituloinf.Margin = New Padding(0, 0, 20, 0) : extraGrid.Controls.Add(Tituloinf, 1, 0)
        extraGrid.Controls.Add(LabelFor(TextOf("Nota al pie", "Footer")), 2, 0) : notapie.Dock = DockStyle.Fill : notapie.Margin = New Padding(0) : extraGrid.Controls.Add(notapie, 3, 0)
        extras.Body.Controls.Add(extraGrid)
        root.Controls.Add(extras, 0, 3) : root.SetColumnSpan(extras, 2)
        scroller.Controls.Add(root)
        ' The root keeps a minimum of 990×778. The 40 and 28 subtracted match the scroller's
        ' horizontal (20 + 20) and vertical (12 + 16) padding. For example, a scroller 1100 px
        ' wide gives a root 1060 px wide, while a scroller 900 px wide gives 990 px and scrolls
        ' sideways.
        AddHandler scroller.Resize, Sub() root.Size = New Size(Math.Max(990, scroller.ClientSize.Width - 40), Math.Max(778, scroller.ClientSize.Height - 28))
        ' BringToFront puts the scroller first in z-order, so it is docked last. Its Fill then
        ' takes only the space left above the bottom bar. The same size rule as the resize handler
        ' is applied once here because no resize has fired yet.
        Controls.Add(scroller) : Controls.Add(bottomBar) : scroller.BringToFront() : root.Size = New Size(Math.Max(990, scroller.ClientSize.Width - 40), Math.Max(778, scroller.ClientSize.Height - 28)) : ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Places every grade row at a fixed height of 36 px and splits the width left after the fixed
    ''' parts between field and title. It does nothing once the panel is gone, because it is driven
    ''' by the panel's Resize event.
    ''' </summary>
    Private Sub LayoutElementRows()
        If panelele Is Nothing OrElse panelele.IsDisposed Then Return
        ' Room for a vertical scrollbar is always kept, and rows never get narrower than 430 px
        ' even if that causes horizontal clipping.
        Dim rowWidth = Math.Max(430, panelele.ClientSize.Width - SystemInformation.VerticalScrollBarWidth - 3)
        ' Subtracts fixed amounts of 32, 76 and 22 px. For example, a 600 px panel with a 17 px
        ' scrollbar gives rowWidth 580 and flexible 450, so the field gets CInt(207.0) = 207 px
        ' and the title gets 243 px.
        Dim flexible = rowWidth - 32 - 76 - 22
        ' AutoScrollPosition.Y is zero or negative once scrolled. Adding it keeps hand-placed rows
        ' in step with the current scroll offset instead of jumping back to the top.
        Dim scrollY = panelele.AutoScrollPosition.Y
        For row = 0 To _elements.Count - 1
            Dim item = _elements(row)
            item.Panel.SetBounds(0, row * 36 + scrollY, rowWidth, 36)
            item.Field.Width = CInt(flexible * 0.46)
            item.Title.Width = flexible - item.Field.Width
            item.Decimals.Width = 67
            For Each child As Control In item.Panel.Controls : child.Margin = New Padding(0, 3, 7, 3) : Next
            ' The first child of each row panel is fixed at 25 px wide.
            item.Panel.Controls(0).Width = 25
        Next
        ' Rows are placed by SetBounds, so the panel cannot measure them itself. This tells it the
        ' full content height, for example 10 rows need 360 px, so that vertical scrolling works.
        panelele.AutoScrollMinSize = New Size(0, _elements.Count * 36)
    End Sub

    ''' <summary>
    ''' Builds the print-page card. The combo list has five named sizes followed by a Custom entry.
    ''' SetPaperPreset shows the custom width/height inputs only when the selected index equals
    ''' PresetSizes.Length.
    ''' </summary>
    Private Function BuildPaperCard() As Control
        Dim card As New ReportCard(TextOf("Página de impresión", "Print page")) With {.Dock = DockStyle.Fill, .Margin = New Padding(0)}
        Dim paperLayout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2}
        paperLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F)) : paperLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 118.0F))
        Dim info As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False}
        _paperPreset.Items.AddRange(New Object() {"A4 · 210 × 297 mm", "A3 · 297 × 420 mm", "A5 · 148 × 210 mm", "Carta · 216 × 279 mm", "Legal · 216 × 356 mm", TextOf("Personalizado", "Custom")})
        info.Controls.Add(_paperPreset)
        Dim orientation As New FlowLayoutPanel With {.AutoSize = True, .WrapContents = False, .Margin = New Padding(0, 10, 0, 4)}
        ' Landscape is checked before the handlers below are attached, so this default does not
        ' call horizontal_Click.
        _portrait.Text = TextOf("▯ Vertical", "▯ Portrait") : _landscape.Text = TextOf("▭ Horizontal", "▭ Landscape") : _landscape.Checked = True
        orientation.Controls.Add(_portrait) : orientation.Controls.Add(_landscape) : info.Controls.Add(orientation)
        _paperWidth.DecimalPlaces = 2 : _paperHeight.DecimalPlaces = 2 : _paperWidth.Width = 72 : _paperHeight.Width = 72
        _customPaper.Controls.Add(LabelFor(TextOf("cm", "cm"))) : _customPaper.Controls.Add(_paperWidth) : _customPaper.Controls.Add(New Label With {.Text = "×", .AutoSize = True}) : _customPaper.Controls.Add(_paperHeight)
        info.Controls.Add(_customPaper)
        paperLayout.Controls.Add(info, 0, 0) : _paperPicture.Dock = DockStyle.Fill : paperLayout.Controls.Add(_paperPicture, 1, 0)
        card.Body.Controls.Add(paperLayout)
        AddHandler _paperPreset.SelectedIndexChanged, Sub() SetPaperPreset()
        AddHandler _portrait.CheckedChanged, Sub() vertical_Click()
        AddHandler _landscape.CheckedChanged, Sub() horizontal_Click()
        AddHandler _paperWidth.ValueChanged, Sub() PaperSizeChanged()
        AddHandler _paperHeight.ValueChanged, Sub() PaperSizeChanged()
        ' This runs after the handlers are attached, so moving from no selection to index 0 fires
        ' SetPaperPreset. That fills width and height for the first preset in landscape, refreshes
        ' the thumbnail and calls Changed.
        _paperPreset.SelectedIndex = 0
        Return card
    End Function

    ''' <summary>
    ''' Applies the chosen preset to the width and height inputs. It returns at once while
    ''' _paperUpdating is set, so it does not run again in the middle of its own update.
    ''' </summary>
    Private Sub SetPaperPreset()
        If _paperUpdating Then Return
        ' The custom size inputs are visible only for the entry just past the preset sizes, which
        ' is the Custom item.
        _customPaper.Visible = _paperPreset.SelectedIndex = PresetSizes.Length
        ' Only indexes that have a preset size write values; the Custom item and no selection
        ' leave width and height as they are.
        If _paperPreset.SelectedIndex >= 0 AndAlso _paperPreset.SelectedIndex < PresetSizes.Length Then
            Dim source = PresetSizes(_paperPreset.SelectedIndex)
            ' Landscape swaps the preset's sides: a preset with Width w and Height h writes width
            ' h and height w. The flag is true during both writes, and those writes raise the
            ' width and height ValueChanged events.
            _paperUpdating = True : _paperWidth.Value = CDec(If(_landscape.Checked, source.Height, source.Width)) : _paperHeight.Value = CDec(If(_landscape.Checked, source.Width, source.Height)) : _paperUpdating = False
        End If
        ' Runs for every selection, including Custom, so the thumbnail and change notification
        ' always follow the combo.
        RefreshPaperThumbnail() : Changed()
    End Sub
End Class
