' Drives the paper-size, template and report-layout controls of the block report form and keeps
' them in step with one another. Paper width and height are the source of truth: orientation
' buttons, the preset list, the custom-size panel and the page thumbnail are all recomputed from
' them under the _paperUpdating guard. Template commands read and write configurations through
' _catalog and rebuild the _savedTemplates list afterwards. The constructor fills the group and
' element editors from the source schema while _updating is True. It then hooks change handlers
' across the control tree so that any later edit runs Changed, which marks the report stale and
' refreshes the send buttons.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf
Imports QuavaRex.Display

Partial Public Class ParallelBlockReportForm
    Inherits Form

    ''' <summary>
    ''' Preset dropdown; SelectPaperFromDimensions selects by index, where the index just past the
    ''' last preset stands for a size that matches no preset.
    ''' </summary>
    Private ReadOnly _paperPreset As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Name = "paperPreset", .Width = 220}
    ''' <summary>
    ''' Shown as a toggle button; its Checked state is always derived from width versus height,
    ''' never stored separately.
    ''' </summary>
    Private ReadOnly _portrait As New RadioButton() With {.Appearance = Appearance.Button, .Text = "Vertical", .Name = "paperPortrait", .TextAlign = ContentAlignment.MiddleCenter, .Width = 106, .Height = 34, .FlatStyle = FlatStyle.Flat}
    Private ReadOnly _landscape As New RadioButton() With {.Appearance = Appearance.Button, .Text = "Horizontal", .Name = "paperLandscape", .TextAlign = ContentAlignment.MiddleCenter, .Width = 106, .Height = 34, .FlatStyle = FlatStyle.Flat}
    Private ReadOnly _paperPicture As New PaperThumbnail()
    ''' <summary>
    ''' Panel for typed dimensions, made visible only when the current size matches no preset.
    ''' </summary>
    Private ReadOnly _customPaper As New FlowLayoutPanel() With {.AutoSize = True, .WrapContents = False}

    ''' <summary>
    ''' Swaps the two dimensions so the long side runs the requested way. For example, width 29.7
    ''' and height 21 with horizontal False gives width 21 and height 29.7. The guard stops the swap
    ''' from being re-entered by handlers that fire while the values are being written.
    ''' </summary>
    Private Sub OrientPaper(horizontal As Boolean)
        If _paperUpdating Then Return
        Dim shortSide = Math.Min(_paperWidth.Value, _paperHeight.Value)
        Dim longSide = Math.Max(_paperWidth.Value, _paperHeight.Value)
        ' Both values are written under the guard so the thumbnail and radio state are rebuilt
        ' once, from the final pair.
        _paperUpdating = True
        _paperWidth.Value = If(horizontal, longSide, shortSide)
        _paperHeight.Value = If(horizontal, shortSide, longSide)
        _paperUpdating = False
        ' Refresh runs after the guard is cleared so it can resync the radio buttons as well.
        RefreshPaperThumbnail()
        Changed()
    End Sub

    ''' <summary>
    ''' Repaints the thumbnail and restyles both orientation buttons. It is also called after every
    ''' element or generic control edit, so it must stay cheap.
    ''' </summary>
    Private Sub RefreshPaperThumbnail()
        ' Skipped while another method holds the guard, so the radio states that method is setting
        ' are not overwritten midway.
        If Not _paperUpdating Then
            _paperUpdating = True
            ' Equal sides count as portrait, because only a strictly wider page checks the
            ' landscape button.
            _landscape.Checked = _paperWidth.Value > _paperHeight.Value
            _portrait.Checked = Not _landscape.Checked
            _paperUpdating = False
        End If
        _paperPicture.PageSizeCm = New SizeF(_paperWidth.Value, _paperHeight.Value)
        _paperPicture.Invalidate()
        _portrait.BackColor = If(_portrait.Checked, Color.FromArgb(225, 238, 252), Color.White)
        _landscape.BackColor = If(_landscape.Checked, Color.FromArgb(225, 238, 252), Color.White)
        _portrait.FlatAppearance.BorderColor = If(_portrait.Checked, Accent, Color.FromArgb(210, 219, 230))
        _landscape.FlatAppearance.BorderColor = If(_landscape.Checked, Accent, Color.FromArgb(210, 219, 230))
    End Sub

    ''' <summary>
    ''' Derives orientation and preset from the current dimensions. It is used when dimensions
    ''' arrive from elsewhere rather than from the orientation buttons.
    ''' </summary>
    Private Sub SelectPaperFromDimensions()
        _paperUpdating = True
        _landscape.Checked = _paperWidth.Value > _paperHeight.Value
        _portrait.Checked = Not _landscape.Checked
        Dim shortSide = Math.Min(_paperWidth.Value, _paperHeight.Value)
        Dim longSide = Math.Max(_paperWidth.Value, _paperHeight.Value)
        ' Presets are matched in portrait order, short side against Width and long side against
        ' Height, within 0.05 of a unit. Therefore 21 x 29.7 and 29.7 x 21 both find the same
        ' preset, while 21 x 29.8 finds none.
        Dim index = Array.FindIndex(PresetSizes, Function(size) Math.Abs(size.Width - shortSide) < 0.05F AndAlso Math.Abs(size.Height - longSide) < 0.05F)
        ' No match selects the entry after the presets and reveals the custom panel.
        _paperPreset.SelectedIndex = If(index < 0, PresetSizes.Length, index)
        _customPaper.Visible = index < 0
        _paperUpdating = False
        RefreshPaperThumbnail()
    End Sub


    ''' <summary>
    ''' Excluded from RegisterChanges, so browsing templates never marks the report stale.
    ''' </summary>
    Private ReadOnly _savedTemplates As New ComboBox() With {.Name = "savedTemplates", .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 180, .DropDownWidth = 420, .MaxDropDownItems = 16, .AutoCompleteSource = AutoCompleteSource.ListItems, .AutoCompleteMode = AutoCompleteMode.SuggestAppend}

    ''' <summary>
    ''' Adds the label, list and three buttons to the given panel in display order and wires the
    ''' handlers. The manage button pops up a menu for rename and delete.
    ''' </summary>
    Private Sub BuildTemplateControls(panel As Panel)
        Dim templateLabel As New Label() With {.Text = TextOf("Plantilla", "Template"), .AutoSize = True, .ForeColor = Muted, .Margin = New Padding(0, 10, 8, 0)}
        _savedTemplates.Margin = New Padding(0, 6, 8, 0)
        _loadTemplate = Secondary(TextOf("Cargar", "Load"))
        _loadTemplate.Name = "loadTemplate"
        _saveTemplate = Secondary(TextOf("Guardar…", "Save…"))
        _saveTemplate.Name = "saveTemplate"
        _manageTemplates = Secondary("⋯")
        _manageTemplates.Name = "manageTemplates"
        _manageTemplates.Padding = New Padding(7, 7, 7, 7)
        panel.Controls.Add(templateLabel)
        panel.Controls.Add(_savedTemplates)
        panel.Controls.Add(_loadTemplate)
        panel.Controls.Add(_saveTemplate)
        panel.Controls.Add(_manageTemplates)
        AddHandler _savedTemplates.SelectedIndexChanged, Sub() UpdateTemplateButtons()
        ' Each time the list opens it is reloaded from the catalog, keeping the current selection
        ' by name.
        AddHandler _savedTemplates.DropDown, Sub() RefreshTemplates(SelectedTemplate()?.Nombre)
        AddHandler _loadTemplate.Click, Sub() OpenTemplate()
        AddHandler _saveTemplate.Click, Sub() SaveTemplate()
        Dim actions As New ContextMenuStrip(components)
        actions.Items.Add(TextOf("Renombrar plantilla…", "Rename template…"), Nothing, Sub() RenameTemplate())
        actions.Items.Add(TextOf("Eliminar plantilla…", "Delete template…"), Nothing, Sub() DeleteTemplate())
        ' The menu is shown just below the manage button by offsetting it by the button's height.
        AddHandler _manageTemplates.Click, Sub(sender, e) actions.Show(_manageTemplates, New Point(0, _manageTemplates.Height))
    End Sub

    ''' <summary>
    ''' Returns Nothing when a placeholder string is the selected item, so callers can treat "no
    ''' real template" uniformly.
    ''' </summary>
    Private Function SelectedTemplate() As PlantillaImportadaNueva
        Return TryCast(_savedTemplates.SelectedItem, PlantillaImportadaNueva)
    End Function

    ''' <summary>
    ''' Load and manage are enabled only when a real template is selected; save is handled by
    ''' RefreshTemplates.
    ''' </summary>
    Private Sub UpdateTemplateButtons()
        _loadTemplate.Enabled = SelectedTemplate() IsNot Nothing
        _manageTemplates.Enabled = _loadTemplate.Enabled
    End Sub

    ''' <summary>
    ''' Rebuilds the list from the catalog. It keeps the named template selected if it still exists,
    ''' otherwise the first item. On any catalog error it falls back to a single placeholder and
    ''' disables saving.
    ''' </summary>
    Private Sub RefreshTemplates(Optional selectedName As String = Nothing)
        _refreshingTemplates = True
        Try
            ' The current name is captured before Items.Clear, which would lose the selection.
            Dim current = If(selectedName, SelectedTemplate()?.Nombre)
            Dim templates = _catalog.List()
            _savedTemplates.Items.Clear()
            For Each template In templates
                _savedTemplates.Items.Add(template)
            Next
            If templates.Count = 0 Then
                ' With no templates, a plain string placeholder is selected; SelectedTemplate
                ' turns it into Nothing, which disables Load and manage.
                _savedTemplates.Items.Add(TextOf("Sin plantillas guardadas", "No saved templates"))
                _savedTemplates.SelectedIndex = 0
            Else
                Dim selected = templates.FindIndex(Function(template) String.Equals(template.Nombre, current, StringComparison.OrdinalIgnoreCase))
                ' Matching is case-insensitive, in line with the comparisons used by the other
                ' template commands.
                _savedTemplates.SelectedIndex = If(selected < 0, 0, selected)
            End If
            _saveTemplate.Enabled = True
            ' A migration warning is shown in the status line without failing the refresh.
            If Not String.IsNullOrWhiteSpace(_catalog.MigrationWarning) Then mensa.Text = ReportError.Message(New IOException(_catalog.MigrationWarning))
        Catch ex As Exception
            _savedTemplates.Items.Clear()
            _savedTemplates.Items.Add(TextOf("Plantillas no disponibles", "Templates unavailable"))
            _savedTemplates.SelectedIndex = 0
            _saveTemplate.Enabled = False
            mensa.Text = ReportError.Message(ex)
        Finally
            _refreshingTemplates = False
            ' Runs in Finally so the buttons reflect whatever the list ended up holding, including
            ' the error placeholder.
            UpdateTemplateButtons()
        End Try
    End Sub

    ''' <summary>
    ''' Looks the name up again in a fresh catalog listing, so the configuration applied is the
    ''' stored one, not the copy held by the list item.
    ''' </summary>
    Private Sub OpenTemplate()
        Dim selected = SelectedTemplate()
        If selected Is Nothing Then Return
        Try
            Dim template = _catalog.List().FirstOrDefault(Function(item) String.Equals(item.Nombre, selected.Nombre, StringComparison.OrdinalIgnoreCase))
            ' A template removed since the list was filled lands in the Catch, which warns and
            ' reloads the list.
            If template Is Nothing Then Throw New ArgumentException("TemplateNotFound")
            ApplyTemplate(template.Configuracion)
            ' Remembered so a later save offers this name and overwrites it without asking.
            _activeTemplateName = template.Nombre
            mensa.Text = TextOf("Plantilla cargada: ", "Template loaded: ") & template.Nombre
        Catch ex As Exception
            MessageBox.Show(Me, ReportError.Message(ex), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            RefreshTemplates()
        End Try
    End Sub

    ''' <summary>
    ''' The configuration is captured before the name dialog opens, so it reflects the form as it
    ''' was when Save was clicked.
    ''' </summary>
    Private Sub SaveTemplate()
        Try
            Dim config = Configuration()
            Dim suggestedName = _activeTemplateName
            ' The active template name is suggested first, then the report title.
            Using dialog As New TemplateNameDialog(TextOf("Guardar plantilla", "Save template"), If(suggestedName, Tituloinf.Text), _language)
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                Dim chosenName = dialog.TemplateName
                ' Overwrite confirmation is asked only when the chosen name differs from the
                ' active one and already exists. Saving under the active name replaces it
                ' silently.
                If Not String.Equals(chosenName, suggestedName, StringComparison.OrdinalIgnoreCase) AndAlso _catalog.List().Any(Function(template) String.Equals(template.Nombre, chosenName, StringComparison.OrdinalIgnoreCase)) Then
                    If MessageBox.Show(Me, TextOf("Ya existe una plantilla con ese nombre. ¿Sustituirla?", "A template with this name already exists. Replace it?"), Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
                End If
                ' The catalog returns the name it actually stored, and that returned name is used
                ' from here on.
                chosenName = _catalog.Save(chosenName, config)
                _activeTemplateName = chosenName
                RefreshTemplates(chosenName)
                mensa.Text = TextOf("Plantilla guardada: ", "Template saved: ") & chosenName
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, ReportError.Message(ex), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Renames through the catalog. If the renamed template is the active one, the active name
    ''' follows it.
    ''' </summary>
    Private Sub RenameTemplate()
        Dim selected = SelectedTemplate()
        If selected Is Nothing Then Return
        Try
            Using dialog As New TemplateNameDialog(TextOf("Renombrar plantilla", "Rename template"), selected.Nombre, _language)
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                _catalog.Rename(selected.Nombre, dialog.TemplateName)
                If String.Equals(_activeTemplateName, selected.Nombre, StringComparison.OrdinalIgnoreCase) Then _activeTemplateName = dialog.TemplateName
                RefreshTemplates(dialog.TemplateName)
                mensa.Text = TextOf("Plantilla renombrada.", "Template renamed.")
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, ReportError.Message(ex), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' The confirmation defaults to No and is asked before the Try, so declining never touches the
    ''' catalog.
    ''' </summary>
    Private Sub DeleteTemplate()
        Dim selected = SelectedTemplate()
        If selected Is Nothing Then Return
        If MessageBox.Show(Me, TextOf("¿Eliminar la plantilla ", "Delete template ") & selected.Nombre & "?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Try
            _catalog.Delete(selected.Nombre)
            ' Deleting the active template clears the active name, so the next save suggests the
            ' report title instead.
            If String.Equals(_activeTemplateName, selected.Nombre, StringComparison.OrdinalIgnoreCase) Then _activeTemplateName = Nothing
            RefreshTemplates()
            mensa.Text = TextOf("Plantilla eliminada.", "Template deleted.")
        Catch ex As Exception
            MessageBox.Show(Me, ReportError.Message(ex), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Public Property LastResult As DataTable

    ''' <summary>
    ''' Chooses the Spanish text when _language resolves to a culture whose two-letter code is "es",
    ''' and English for every other culture.
    ''' </summary>
    Private Function TextOf(es As String, en As String) As String
        Return If(CultureInfo.GetCultureInfo(_language).TwoLetterISOLanguageName = "es", es, en)
    End Function

    Private ReadOnly _elements As New List(Of ElementEditor)()
    Private ReadOnly _factor As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 150}
    ''' <summary>
    ''' Defaults to 29.7 x 21, wider than tall, so the form starts in landscape.
    ''' </summary>
    Private ReadOnly _paperWidth As New NumericUpDown() With {.Minimum = 10, .Maximum = 200, .DecimalPlaces = 1, .Value = 29.7D, .Width = 75}
    Private ReadOnly _paperHeight As New NumericUpDown() With {.Minimum = 10, .Maximum = 200, .DecimalPlaces = 1, .Value = 21D, .Width = 75}
    Private ReadOnly _timer As New Timer() With {.Interval = 700}
    ''' <summary>
    ''' Replaced, not reused, once cancelled; see the FormClosing handler.
    ''' </summary>
    Private _cancel As New Threading.CancellationTokenSource()
    ''' <summary>
    ''' Starts True so every Changed call raised while the constructor fills controls is ignored; it
    ''' is cleared near the end of the constructor.
    ''' </summary>
    Private _updating As Boolean = True

    ''' <summary>
    ''' Setup order matters: lists are filled and defaults set first, handlers are attached
    ''' afterwards, then templates load and _updating is released.
    ''' </summary>
    Public Sub New(source As ReportBlockSource, language As String, license As Func(Of RMFreeCore.Licensing.LicenseInformation), Optional credentials As Func(Of RMFreeCore.Integrations.Minetrack.MinetrackCredentials) = Nothing, Optional templateStore As ReportTemplateStore = Nothing)
        _source = source
        _language = language
        _license = license
        _credentials = credentials
        ' Without a supplied store, one is created with all-Nothing arguments.
        _catalog = If(templateStore, New ReportTemplateStore(Nothing, Nothing, Nothing, Nothing, Nothing))
        InitializeComponent()
        AutoScaleMode = AutoScaleMode.None
        DialogLayout.Begin(Me)
        BuildNodeLayout()
        Dim fields = source.Schema.Columns.Cast(Of DataColumn)().Select(Function(column) column.ColumnName).ToArray()
        For Each combo In GroupFields()
            ' A blank first entry lets a group row have no field; index 0 selects it.
            combo.Items.Add("")
            combo.Items.AddRange(fields)
            combo.SelectedIndex = 0
        Next
        For Each combo In GroupOrders()
            combo.SelectedIndex = 0
        Next
        For groupIndex = 0 To 4
            ' The loop variable is copied into a local so each handler keeps its own row number.
            Dim index = groupIndex
            AddHandler GroupFields()(index).SelectedIndexChanged, Sub()
                                                                       Dim title = GroupTitles()(index)
                                                                       ' The title is replaced only if it is blank or still
                                                                       ' equals the last auto-filled title, so typed titles
                                                                       ' survive field changes. _lastGroupTitle is a single
                                                                       ' field shared by all five rows.
                                                                       If title.Text = _lastGroupTitle OrElse String.IsNullOrWhiteSpace(title.Text) Then
                                                                           title.Text = GroupFields()(index).SelectedItem?.ToString()
                                                                           _lastGroupTitle = title.Text
                                                                       End If
                                                                       Changed()
                                                                   End Sub
            AddHandler GroupChecks()(index).CheckedChanged, Sub()
                                                                 RefreshGroups()
                                                                 Changed()
                                                             End Sub
        Next
        ' Only columns that MotorInformeNuevo.EsNumerico accepts are offered for campopeso8,
        ' _factor and the element fields.
        Dim numericFields = source.Schema.Columns.Cast(Of DataColumn)().Where(Function(column) MotorInformeNuevo.EsNumerico(column.DataType)).Select(Function(column) column.ColumnName).ToArray()
        campopeso8.Items.Add("")
        campopeso8.Items.AddRange(numericFields)
        _factor.Items.Add("")
        _factor.Items.AddRange(numericFields)
        campopeso8.SelectedItem = If(source.WeightField, "")
        _factor.SelectedItem = If(source.FactorField, "")
        usofactor.Checked = _factor.Text <> ""
        ' The source's group field is applied only if the schema has it, compared
        ' case-insensitively.
        If fields.Contains(source.GroupField, StringComparer.OrdinalIgnoreCase) Then
            campos.SelectedItem = source.GroupField
            titulo.Text = source.GroupField
        End If
        Tituloinf.Text = source.Name
        campovol.Checked = True
        ch.Checked = True
        cuantosele.Maximum = 1000
        cuantosele.Minimum = 0D
        ' Clamped to 1000 to match Maximum. A Nothing GradeFields gives 0, so the loop below never
        ' runs and never indexes it.
        cuantosele.Value = Math.Min(1000D, If(source.GradeFields, Array.Empty(Of String)()).Length)
        ' Called directly because the ValueChanged handler is attached only later; it creates one
        ' editor per grade field for the loop below.
        ResizeElements()
        For i = 0 To _elements.Count - 1
            _elements(i).Field.SelectedItem = source.GradeFields(i)
            _elements(i).Title.Text = source.GradeFields(i)
        Next
        RefreshGroups()
        RegisterChanges(Me)
        AddHandler cuantosele.ValueChanged, Sub() ResizeElements()
        AddHandler Button4.Click, Sub() CloseClick()
        AddHandler Button5.Click, Async Sub() Await RunAsync(AddressOf PreviewAsync)
        AddHandler gjson.Click, Sub() gjson_Click()
        AddHandler gjson1.Click, Sub() gjson1_Click()
        AddHandler envia_csv.Click, Sub() envia_csv_Click()
        AddHandler _timer.Tick, Sub() UpdateApiButtons()
        ' While a run is busy, closing is refused. A fresh token source is swapped in before the
        ' old one is cancelled, so the next run starts uncancelled.
        AddHandler FormClosing, Sub(sender As Object, e As FormClosingEventArgs)
                                    If _busy Then
                                        Dim cancelled = _cancel
                                        _cancel = New Threading.CancellationTokenSource()
                                        cancelled.Cancel()
                                        e.Cancel = True
                                    End If
                                End Sub
        ' If the report is stale when the form closes, the active template name is forgotten.
        AddHandler FormClosed, Sub() If Not _current Then _activeTemplateName = Nothing
        AddHandler FormClosed, Sub() ParallelBlockReportForm_Closed()
        RefreshTemplates()
        _updating = False
        ' Each 700 ms tick re-reads the licence for the send buttons; _updating is already False by then.
        _timer.Start()
        UpdateApiButtons()
    End Sub

    ''' <summary>
    ''' Each call builds a new array. Indexes 0 to 4 line up across GroupFields, GroupTitles,
    ''' GroupOrders and GroupChecks, so one index addresses a whole group row.
    ''' </summary>
    Private Function GroupFields() As ComboBox()
        Return New ComboBox() {campos, campos1, campos2, campos3, campos4}
    End Function

    Private Function GroupTitles() As TextBox()
        Return New TextBox() {titulo, titulo1, titulo2, titulo3, titulo4}
    End Function

    Private Function GroupOrders() As ComboBox()
        Return New ComboBox() {orden, orden1, orden2, orden3, orden4}
    End Function

    Private Function GroupChecks() As CheckBox()
        Return New CheckBox() {ch, ch1, ch2, ch3, ch4}
    End Function

    ''' <summary>
    ''' A group row's field, title and order are editable only while its check box is set.
    ''' </summary>
    Private Sub RefreshGroups()
        For index = 0 To 4
            Dim enabled = GroupChecks()(index).Checked
            GroupFields()(index).Enabled = enabled
            GroupTitles()(index).Enabled = enabled
            GroupOrders()(index).Enabled = enabled
        Next
    End Sub

    ''' <summary>
    ''' Trims or grows the element rows to the cuantosele value. Rows are removed from the end and
    ''' their panels disposed; new rows are appended with their own handlers.
    ''' </summary>
    Private Sub ResizeElements()
        panelele.SuspendLayout()
        While _elements.Count > Convert.ToInt32(cuantosele.Value)
            Dim editor = _elements(_elements.Count - 1)
            _elements.Remove(editor)
            editor.Panel.Dispose()
        End While
        ' Recomputed on every call so new rows list the current numeric columns, with no blank
        ' entry.
        Dim numericFields = _source.Schema.Columns.Cast(Of DataColumn)().Where(Function(column) MotorInformeNuevo.EsNumerico(column.DataType)).Select(Function(column) column.ColumnName).ToArray()
        While _elements.Count < Convert.ToInt32(cuantosele.Value)
            Dim row = _elements.Count
            Dim editor As New ElementEditor() With {
                .Field = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 180},
                .Title = New TextBox() With {.Width = 180},
                .Decimals = New NumericUpDown() With {.Minimum = 0D, .Maximum = 10D, .Value = 2D, .Width = 55}
            }
            Dim panel As New FlowLayoutPanel() With {
                .Height = 31,
                .Width = 530,
                .Left = 0,
                .Top = row * 32,
                .WrapContents = False
            }
            panel.Controls.Add(New Label() With {
                .Text = (row + 1).ToString(),
                .Width = 24,
                .TextAlign = ContentAlignment.MiddleRight
            })
            editor.Field.Items.AddRange(numericFields)
            panel.Controls.Add(editor.Field)
            panel.Controls.Add(editor.Title)
            panel.Controls.Add(editor.Decimals)
            editor.Panel = panel
            _elements.Add(editor)
            panelele.Controls.Add(panel)
            AddHandler editor.Field.SelectedIndexChanged, Sub()
                                                              ' Uses the same auto-title rule as the group rows,
                                                              ' but with its own _lastElementTitle shared by all
                                                              ' element rows.
                                                              If editor.Title.Text = _lastElementTitle OrElse String.IsNullOrWhiteSpace(editor.Title.Text) Then
                                                                  editor.Title.Text = editor.Field.SelectedItem?.ToString()
                                                                  _lastElementTitle = editor.Title.Text
                                                              End If
                                                              RefreshPaperThumbnail()
                                                              Changed()
                                                          End Sub
            AddHandler editor.Title.TextChanged, Sub()
                                                     RefreshPaperThumbnail()
                                                     Changed()
                                                 End Sub
            AddHandler editor.Decimals.ValueChanged, Sub()
                                                         RefreshPaperThumbnail()
                                                         Changed()
                                                     End Sub
        End While
        LayoutElementRows()
        panelele.ResumeLayout()
        Changed()
    End Sub

    ''' <summary>
    ''' Walks the whole control tree recursively and hooks text, selection, check and value changes
    ''' to the thumbnail refresh and Changed. Element rows created before this call also receive
    ''' these handlers, on top of their own.
    ''' </summary>
    Private Sub RegisterChanges(parent As Control)
        For Each child As Control In parent.Controls
            If TypeOf child Is TextBox Then
                AddHandler child.TextChanged, Sub()
                                                  RefreshPaperThumbnail()
                                                  Changed()
                                              End Sub
            End If
            ' The template list is skipped so selecting a template does not mark the report stale.
            If TypeOf child Is ComboBox AndAlso child IsNot _savedTemplates Then
                AddHandler DirectCast(child, ComboBox).SelectedIndexChanged, Sub()
                                                                                 RefreshPaperThumbnail()
                                                                                 Changed()
                                                                             End Sub
            End If
            If TypeOf child Is CheckBox Then
                AddHandler DirectCast(child, CheckBox).CheckedChanged, Sub()
                                                                           RefreshPaperThumbnail()
                                                                           Changed()
                                                                       End Sub
            End If
            If TypeOf child Is NumericUpDown Then
                AddHandler DirectCast(child, NumericUpDown).ValueChanged, Sub()
                                                                              RefreshPaperThumbnail()
                                                                              Changed()
                                                                          End Sub
            End If
            RegisterChanges(child)
        Next
    End Sub

    ''' <summary>
    ''' Ignored while _updating. Otherwise it marks the last result out of date, asks for
    ''' regeneration and re-evaluates the send buttons.
    ''' </summary>
    Private Sub Changed()
        If _updating Then Return
        _current = False
        mensa.Text = TextOf("Genera de nuevo el informe para aplicar los cambios.", "Generate the report again to apply changes.")
        UpdateApiButtons()
    End Sub

End Class
