' Implements the event handlers and logic of a block report form. Configuration turns the group
' slots, element rows and options into a validated report configuration, and ApplyTemplate loads a
' saved configuration back into the same controls. CalculateAsync reads the needed fields from the
' source, computes the report off the UI thread and stores the data, result and configuration it
' used. These become the input for the exchange dialogs that OpenExchange opens, and they are only
' reachable once the report is current, the form is idle and the license policy allows it.
Imports System.ComponentModel
Imports System.Threading
Imports QuavaRex.Display
Imports RMFreeCore.Integrations.Minetrack
Imports RMFreeCore.Licensing

Partial Public Class ParallelBlockReportForm
    Inherits Form

    ''' <summary>
    ''' Holds the controls of one element row; _elements keeps one per row, and Configuration and
    ''' ApplyTemplate read and write their Field, Title and Decimals in list order.
    ''' </summary>
    Private Class ElementEditor
        Public Field As ComboBox
        Public Title As TextBox
        Public Decimals As NumericUpDown
        Public Panel As Control
    End Class

    ''' <summary>
    ''' Throws if no weight field is chosen, and then again through MotorInformeNuevo.Validar if the
    ''' columns do not fit the source schema, so a returned configuration has passed both checks.
    ''' </summary>
    Public Function Configuration() As ConfiguracionInformeNuevo
        If campopeso8.Text = "" Then Throw New ArgumentException(TextOf("Selecciona el campo de peso.", "Select the weight field."))
        Dim config As New ConfiguracionInformeNuevo With {.Idioma = _language, .Origen = _source.DatabaseType, .Tabla = _source.Name, .Titulo = Tituloinf.Text, .NotaPie = notapie.Text, .CampoPeso = campopeso8.Text, .CampoFactor = _factor.Text, .UsarFactor = usofactor.Checked, .MostrarPeso = True, .MostrarVolumen = campovol.Checked, .CampoVolumenBloque = _source.VolumeField, .VolumenBloque = 1, .Subtotales = Not nosub.Checked, .AnchoPagina = _paperWidth.Value, .AltoPagina = _paperHeight.Value}
        For I = 0 To 4
            ' NivelGrupo comes from the running column count, so skipped slots leave no gaps: if
            ' only slots 0 and 2 are checked and filled, they get levels 1 and 2. SelectedIndex 1
            ' means descending, the same mapping ApplyTemplate writes back.
            If GroupChecks()(I).Checked AndAlso GroupFields()(I).Text <> "" Then config.Columnas.Add(New ColumnaInformeNuevo With {.Campo = GroupFields()(I).Text, .Titulo = GroupTitles()(I).Text, .NivelGrupo = config.Columnas.Count + 1, .Descendente = GroupOrders()(I).SelectedIndex = 1})
        Next
        ' Element columns follow the group columns and do not set NivelGrupo here; ApplyTemplate
        ' treats level 0 as an element.
        For Each element In _elements : config.Columnas.Add(New ColumnaInformeNuevo With {.Campo = element.Field.Text, .Titulo = element.Title.Text, .Decimales = CInt(element.Decimals.Value), .Agregacion = If(config.CampoPeso = "", "Media", "Media ponderada")}) : Next : MotorInformeNuevo.Validar(config, _source.Schema) : Return config
    End Function

    Private Sub UpdateApiButtons()
        ' All four conditions must hold: no run in progress, a report from the last calculation, a
        ' license source and the integration policy accepting that license.
        Dim enabled = Not _busy AndAlso _current AndAlso _license IsNot Nothing AndAlso BlockReportIntegrationPolicy.IsAllowed(_license())
        For Each button In New Button() {gjson, gjson1, envia_csv}
            button.Enabled = enabled
        Next

        If _apiButton IsNot Nothing Then _apiButton.Enabled = enabled
    End Sub

    ''' <summary>
    ''' The destination index is passed unchanged to ReportExchangeForm. Any failure, including the
    ''' missing report or refused license, ends in a warning box and is not rethrown.
    ''' </summary>
    Private Sub OpenExchange(destination As Integer)
        Try
            If Not _current Then Throw New InvalidOperationException(TextOf("Genera primero el informe.", "Generate the report first."))
            ' The session lives only while the dialog is open and is disposed when it closes.
            Using api = New BlockReportApiSession(_license, Nothing)
                If Not api.IsAllowed Then Throw New UnauthorizedAccessException(TextOf("Esta integración no está habilitada para la empresa de la licencia.", "This integration is not enabled for the licensed company."))
                Using form As New ReportExchangeForm(_data, _configuration, api, destination, _credentials)
                    form.ShowDialog(Me)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show(Me, ReportError.Message(ex), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Public Sub ApplyTemplate(config As ConfiguracionInformeNuevo)
        ' Columns with a group level become the group slots in level order, and level 0 columns
        ' become element rows.
        Dim groups = config.Columnas.Where(Function(c) c.NivelGrupo > 0).OrderBy(Function(c) c.NivelGrupo).ToArray(), elements = config.Columnas.Where(Function(c) c.NivelGrupo = 0).ToArray()
        ' Both checks run before any control is touched, so a rejected template leaves the form
        ' unchanged.
        If groups.Length > 5 OrElse elements.Length > 1000 Then Throw New ArgumentException("TemplateFieldsLimit")
        If config.Columnas.Any(Function(c) Not _source.Schema.Columns.Contains(c.Campo)) Then Throw New ArgumentException("FieldChanged")
        ' _updating stays set while the controls are filled, and Changed runs once in Finally
        ' after it is cleared, even if filling fails.
        _updating = True
        Try
            For group = 0 To 4
                ' Slots past the group count are cleared: with 2 groups, slots 2 to 4 end up
                ' unchecked, blank and ascending.
                GroupChecks()(group).Checked = group < groups.Length : GroupFields()(group).SelectedItem = If(group < groups.Length, groups(group).Campo, "") : GroupTitles()(group).Text = If(group < groups.Length, groups(group).Titulo, "") : GroupOrders()(group).SelectedIndex = If(group < groups.Length AndAlso groups(group).Descendente, 1, 0)
            Next
            ' The loop below indexes _elements up to elements.Length - 1, so it relies on
            ' ResizeElements having made that many editors from the new count.
            cuantosele.Value = elements.Length : ResizeElements()
            For index = 0 To elements.Length - 1
                _elements(index).Field.SelectedItem = elements(index).Campo : _elements(index).Title.Text = elements(index).Titulo : _elements(index).Decimals.Value = elements(index).Decimales
            Next
            Tituloinf.Text = config.Titulo : notapie.Text = config.NotaPie : nosub.Checked = Not config.Subtotales : campovol.Checked = config.MostrarVolumen
            ' A weight or factor field that is not in its list is skipped, so the current
            ' selection stays.
            If campopeso8.Items.Contains(config.CampoPeso) Then campopeso8.SelectedItem = config.CampoPeso
            If _factor.Items.Contains(config.CampoFactor) Then _factor.SelectedItem = config.CampoFactor
            ' The factor is only switched on when a factor field is actually selected.
            usofactor.Checked = config.UsarFactor AndAlso _factor.Text <> "" : _paperWidth.Value = config.AnchoPagina : _paperHeight.Value = config.AltoPagina : SelectPaperFromDimensions() : RefreshGroups()
        Finally
            _updating = False : Changed()
        End Try
    End Sub

    Private Sub gjson_Click()
        OpenExchange(0)
    End Sub

    Private Sub gjson1_Click()
        OpenExchange(1)
    End Sub

    Private Sub envia_csv_Click()
        OpenExchange(2)
    End Sub

    Private Sub usofactor_CheckedChanged()
        _factor.Enabled = usofactor.Checked
    End Sub

    Private Sub cuantosele_ValueChanged()
        LayoutElementRows()
    End Sub

    Private Sub vista_Click()
        SetPaperPreset()
    End Sub

    Private Sub vertical_Click()
        If _portrait.Checked Then OrientPaper(False)
    End Sub

    Private Sub horizontal_Click()
        If _landscape.Checked Then OrientPaper(True)
    End Sub

    Private Sub ancho_ValueChanged()
        RefreshPaperThumbnail()
    End Sub

    Private Sub alto_ValueChanged()
        RefreshPaperThumbnail()
    End Sub

    Private Sub TemplateSelected()
        If Not _refreshingTemplates Then UpdateTemplateButtons()
    End Sub

    Private Sub AddTemplateClick()
        RefreshTemplates(Nothing)
    End Sub

    Private Sub OpenTemplateClick()
        OpenTemplate()
    End Sub

    Private Sub SaveTemplateClick()
        SaveTemplate()
    End Sub

    Private Sub RenameTemplateClick()
        RenameTemplate()
    End Sub

    Private Sub DeleteTemplateClick()
        DeleteTemplate()
    End Sub

    Private Sub RefreshGroupsClick()
        RefreshGroups()
    End Sub

    Private Sub ResizeElementsClick()
        ResizeElements()
    End Sub

    Private Sub CloseClick()
        Close()
    End Sub

    ''' <summary>
    ''' RunAsync handles errors and the busy state, so this handler needs no Try.
    ''' </summary>
    Private Async Sub CalculateClick()
        Await RunAsync(Function() CalculateAsync())
    End Sub

    Private Sub evia_devalore_Click()
        OpenExchange(0)
    End Sub

    Private Sub evia_csv_Click()
        OpenExchange(1)
    End Sub

    Private Sub enviacorreo_Click()
        OpenExchange(2)
    End Sub

    Private Sub menu_strippartir_Opened()
        UpdateApiButtons()
    End Sub

    Private Sub ParallelBlockReportForm_Closed()
        ' Stopping the timer and cancelling the token before disposing lets a running calculation
        ' see the cancellation.
        _timer.Stop() : _timer.Dispose() : _cancel.Cancel() : _cancel.Dispose() : _data?.Dispose() : LastResult?.Dispose()
    End Sub

    Private Sub RequirementChanged()
        Changed()
    End Sub

    Private Sub InputTextChanged()
        Changed()
    End Sub

    Private Sub TableChanged()
        Changed()
    End Sub

    Private Sub PaperSizeChanged()
        Changed()
    End Sub

    Private Sub OptionChanged()
        Changed()
    End Sub

    Private Sub ValueChanged()
        Changed()
    End Sub

    Public Async Function CalculateAsync() As Task
        Dim config = Configuration()
        ' The read covers every column plus the weight, the factor only when used, and the volume
        ' field. Empty names drop out and duplicates are compared ignoring case: columns Au and CU
        ' with weight cu read Au and CU once.
        Dim fields = config.Columnas.Select(Function(c) c.Campo).Concat(New String() {config.CampoPeso, If(config.UsarFactor, config.CampoFactor, ""), _source.VolumeField}).Where(Function(n) n <> "").Distinct(StringComparer.OrdinalIgnoreCase).ToArray()
        ' The token is taken once: a close during the run cancels it and renews _cancel for later
        ' runs, and this run must still see the cancelled one.
        Dim cancel = _cancel.Token
        ' The read happens outside the Try, and from here on the Catch disposes blocks if the
        ' calculation fails.
        Dim blocks = Await _source.Read.Invoke(fields, cancel)
        Try
            Dim result = Await Task.Run(Function() MotorInformeNuevo.Calcular(blocks, config), cancel)
            ' Previous data and result are disposed only after the new result exists, so a failed
            ' run keeps the last report usable.
            _data?.Dispose()
            LastResult?.Dispose()
            _data = blocks
            LastResult = result
            _configuration = config
            _current = True
            mensa.Text = blocks.Rows.Count.ToString("N0") & TextOf(" bloques · ", " blocks · ") & result.Rows.Count.ToString("N0") & TextOf(" filas de informe", " report rows")
            UpdateApiButtons()
        Catch
            blocks.Dispose()
            Throw
        End Try
    End Function

    Private Async Function RunAsync(action As Func(Of Task)) As Task
        ' A second call while one is running returns at once without doing anything.
        If _busy Then Return
        _busy = True
        UseWaitCursor = True
        Try
            Enabled = False
            Await action()
        Catch ex As OperationCanceledException
            ' Cancellation only updates the status text, while other errors show a warning box. In
            ' both cases Finally re-enables the form and refreshes the API buttons.
            mensa.Text = TextOf("Operación cancelada.", "Operation cancelled.")
        Catch ex As Exception
            MessageBox.Show(Me, ReportError.Message(ex), Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            _busy = False
            Enabled = True
            UseWaitCursor = False
            UpdateApiButtons()
        End Try
    End Function
End Class
