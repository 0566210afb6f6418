Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Media
Imports Microsoft.VisualBasic.FileIO
Imports QuavaRex.BlockReports
Imports MelviLor
Imports GalvaRo
Imports RMFreeCore
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Models
Imports RMFreeForms

''' <summary>
''' Localizes drill-hole import strings and contains the shared state used by the
''' drill-hole wizard partial classes.
''' </summary>
Partial Public Class SondeoTableImportDialog
    Inherits ParameterWindow
    ''' <summary>
    ''' Returns a localized drill-hole import text.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("SondeoTableImport", key, args)
    End Function

    Private _databaseDestination As New CheckBox
    Private _databaseDeposit As New ComboBox With {.DisplayMemberPath = "Nombre", .MinWidth = 200}
    Private _databaseSamples As New ComboBox With {.DisplayMemberPath = "Name", .MinWidth = 170}
    Private _databaseGeology As New ComboBox With {.DisplayMemberPath = "Name", .MinWidth = 170}
    Private _databaseReplace As New CheckBox
    Private _databaseStatus As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
    Private _destinationFileCaptions As New Dictionary(Of Boreholes.SondeoImportKind, TextBlock)
    Private _skippedReferences As New List(Of String)

    '----------------------------------------------------------------------
    ' Estado - Presentación de la ventana
    '----------------------------------------------------------------------

    ''' <summary>
    ''' Contiene el listado de las pestañas que presenta la interfaz gráfica.
    ''' </summary>
    Private _tabs As New TabControl

    ''' <summary>
    ''' Contiene el listado de las pestañas que presentan mapeos.
    ''' </summary>
    Private _mappingTabs As New TabControl

    ''' <summary>
    ''' Contiene el listado de las pestañas que presenta la vista previa.
    ''' </summary>
    Private _previewTabs As New TabControl

    ''' <summary>
    ''' Contiene los controles que presentan y obtienen los archivos a utilizar.
    ''' </summary>
    Private _sources As New Dictionary(Of Boreholes.SondeoImportKind, SourceInput)

    ''' <summary>
    ''' Contiene los controles que podrán necesitar una actualización de contenido.
    ''' </summary>
    Private ReadOnly _grids As New List(Of DataGrid)

    ''' <summary>
    ''' Contiene el control del nombre del elemento que se va a importar.
    ''' </summary>
    Private _name As New TextBox

    ''' <summary>
    ''' Contiene el control de la descripción del elemento que se va a importar.
    ''' </summary>
    Private _description As New TextBox

    ''' <summary>
    ''' Contiene la opción convención de inclinación.
    ''' </summary>
    Private _dip As New ComboBox

    ''' <summary>
    ''' Contiene la opción de ángulo.
    ''' </summary>
    Private _angle As New ComboBox

    ''' <summary>
    ''' Contiene la opción de extensión de la encuesta.
    ''' </summary>
    Private _extend As New CheckBox

    ''' <summary>
    ''' Contiene la opción de omisión de errores.
    ''' </summary>
    Private _skip As New CheckBox

    ''' <summary>
    ''' Contiene la opción de mostrar unidades en el nombre de las columnas.
    ''' </summary>
    Private _keepUnits As New CheckBox

    ''' <summary>
    ''' Contiene la opción de unificación de intervalos litológicos adyacentes en el registro litológico.
    ''' </summary>
    Private _mergeLithology As New CheckBox

    ''' <summary>
    ''' Contiene el modo de convertir los valores menores al límite de detección.
    ''' </summary>
    Private _belowValues As New ComboBox

    ''' <summary>
    ''' Contiene el modo de convertir los valores faltantes.
    ''' </summary>
    Private _missingValues As New ComboBox

    ''' <summary>
    ''' Contiene el modo de convertir otros valores no numéricos.
    ''' </summary>
    Private _otherValues As New ComboBox

    ''' <summary>
    ''' Contiene el detalle de valores especiales descubiertos por la ventana para mapear otros valores no numéricos.
    ''' </summary>
    Private _valuesSummary As New TextBlock

    ''' <summary>
    ''' Contiene el último tipo de tratamiento confirmado por el usuario para valores especiales.
    ''' </summary>
    Private _confirmedTreatment As String = ""

    ''' <summary>
    ''' Contiene el control de importación con opciones.
    ''' </summary>
    Private _summary As New TextBlock

    ''' <summary>
    ''' Contiene el estado visible de la última operación de preparación o importación.
    ''' </summary>
    Private _status As New TextBlock

    ''' <summary>
    ''' Contiene la barra de progreso activa mientras se prepara una importación.
    ''' </summary>
    Private _progress As New ProgressBar

    ''' <summary>
    ''' Contiene el botón de navegación con las reglas de avance y retorno del asistente.
    ''' </summary>
    Private _previous As New Button

    ''' <summary>
    ''' Contiene el botón de navegación con las reglas de avance y retorno del asistente.
    ''' </summary>
    Private _next As New Button

    ''' <summary>
    ''' Contiene el botón de importación con opciones.
    ''' </summary>
    Private _import As New Button

    ''' <summary>
    ''' Contiene el botón que cierra el cuadro de diálogo.
    ''' </summary>
    Private _cancel As New Button

    ''' <summary>
    ''' Usa una instancia de estado para regular el evento <see cref="SourceInput.Changed"/> y evitar una actualización múltiple.
    ''' </summary>
    Private _updating As Boolean = True

    '----------------------------------------------------------------------
    ' Estado - Importación
    '----------------------------------------------------------------------

    Public Property ImportedIndex As Integer = -1

    Public Property DatabaseSaved As Boolean

    Private _destinationHost As New StackPanel

    Public Sub New(project As ProyectoGeom, refresh As Action)
        Me.New(project, refresh, Nothing, False)
    End Sub

    Public Sub New(project As ProyectoGeom, refresh As Action, database As SondeoDataSourceContext, Optional databaseOnly As Boolean = False)
        _databaseOnly = databaseOnly
        _initialDatabase = database?.Clone()
        _project = project
        _refresh = refresh
        Title = T("Title")
        Width = 1190
        Height = 850
        MinWidth = 950
        MinHeight = 680
        WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        ' Local resources under the application brush keys make this window resolve white and
        ' black instead of the application values.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        ' _updating stays True while the interface is built, so Changed events raised while
        ' controls are filled do not invalidate anything.
        BuildInterface()
        _updating = False
        UpdateButtons()
        ' Applied after BuildInterface so the database-only title and locked options replace what
        ' the build set.
        If _databaseOnly Then
            Title = DT("ImportFilesTitle")
            _mergeLithology.IsChecked = False
            _mergeLithology.IsEnabled = False
            _extend.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Habilita o deshabilita los botones de navegación y acción según el estado del procesamiento actual.
    ''' </summary>
    Private Sub UpdateButtons()
        UpdateDestinationCaptions()
        ' El botón Cancelar pasa a ser Cerrar cuando ya no se ejecuta una tarea.
        Dim idle = _cancelSource Is Nothing AndAlso Not _loadingDestination
        _previous.IsEnabled = idle AndAlso _tabs.SelectedIndex > 0
        _next.IsEnabled = idle
        ' Index 2 is the preview tab, where the same button reruns the preparation.
        _next.Content = T(If(_tabs.SelectedIndex = 2, "Recalculate", "Next"))
        ' Import needs at least one hole. Any error count above zero blocks it unless SkipErrors
        ' is set in _settings, not read from the checkbox.
        _import.IsEnabled = idle AndAlso _result IsNot Nothing AndAlso _result.Holes.Count > 0 AndAlso (_result.ErrorCount = 0 OrElse _settings.SkipErrors)
        Dim keepsDatabase = _databaseDestination.IsChecked
        ' A database destination also needs a review with no Blocked row. Without a review, Import
        ' stays disabled even when the prelecture result is valid.
        If keepsDatabase AndAlso _nodeTransfer Is Nothing Then _import.IsEnabled = _import.IsEnabled AndAlso _databaseReview IsNot Nothing AndAlso Not _databaseReview.Rows.Any(Function(r) r.Action = "Blocked")
        _tabs.IsEnabled = idle
        _cancel.Content = T(If(idle, "Close", "Cancel"))
        ' Runs last on purpose: in node-transfer mode it replaces every earlier Import rule.
        ' Import is allowed only while idle, not yet saved, and with both a preview source and a
        ' result.
        If _nodeTransfer IsNot Nothing Then _import.IsEnabled = idle AndAlso Not _nodeSaved AndAlso _previewDatabaseSource IsNot Nothing AndAlso _result IsNot Nothing
        HighlightImportAction(_next, _import)
    End Sub

    ''' <summary>
    ''' Invalida un mapeo de archivos.
    ''' </summary>
    Private Sub InvalidateSources()
        ' Clearing the files also drops the preview and the confirmed treatment. Tabs 1 and 2 are
        ' disabled so the files step must be confirmed again; this assumes at least three tabs
        ' exist.
        If Not _updating Then
            _files = Nothing
            InvalidatePreview()
            _confirmedTreatment = ""
            CType(_tabs.Items(1), TabItem).IsEnabled = False
            CType(_tabs.Items(2), TabItem).IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Invalida un resultado de la prevista.
    ''' </summary>
    Private Sub InvalidatePreview()
        If _updating Then Exit Sub
        ' In node-transfer mode the preview is restored rather than cleared, and the Changed
        ' status is not shown.
        If _nodeTransfer IsNot Nothing Then
            RestoreNodeTransferPreview()
            Exit Sub
        End If
        _result = Nothing
        _databaseReview = Nothing
        _databaseRequest = Nothing
        _reviewFiles = Nothing
        _elementEditor = Nothing
        _summary.Text = ""
        _previewTabs.Items.Clear()
        ' Called after _result is cleared so Import becomes disabled.
        UpdateButtons()
        _status.Text = T("Changed")
    End Sub

    ''' <summary>
    ''' Inicia una tarea de larga duración.
    ''' </summary>
    Private Function BeginWork() As CancellationTokenSource
        ' Set before UpdateButtons so the buttons already see the dialog as busy and disable
        ' navigation.
        _cancelSource = New CancellationTokenSource
        _progress.IsIndeterminate = True
        UpdateButtons()
        Return _cancelSource
    End Function

    ''' <summary>
    ''' Finaliza una tarea de larga duración.
    ''' </summary>
    Private Sub EndWork(source As CancellationTokenSource)
        ' _cancelSource must be cleared before UpdateButtons and Close. Otherwise the buttons stay
        ' disabled and OnClosing would cancel the close again.
        _cancelSource = Nothing
        source.Dispose()
        _progress.IsIndeterminate = False
        UpdateButtons()
        If _closeWhenDone Then Close()
    End Sub

    Private Function ReadSettings() As Boreholes.SondeoImportSettings
        ' Each combo SelectedIndex is cast straight to an enum, so item order must match enum
        ' values. No selection gives -1. The name is trimmed; the description is kept as typed.
        Dim settings As New Boreholes.SondeoImportSettings With {
            .DatabaseRecordsOnly = _databaseOnly,
            .Name = _name.Text.Trim(),
            .Description = _description.Text,
            .DipConvention = CType(_dip.SelectedIndex, Boreholes.SondeoDipConvention),
            .AngleUnit = CType(_angle.SelectedIndex, Boreholes.SondeoAngleUnit)
        }
        settings.ExtendSurvey = _extend.IsChecked
        settings.SkipErrors = _skip.IsChecked
        settings.KeepUnitsInNames = _keepUnits.IsChecked
        settings.MergeAdjacentLithology = _mergeLithology.IsChecked
        settings.BelowDetection = CType(_belowValues.SelectedIndex, Boreholes.SondeoAssayConversion)
        settings.NotAnalyzed = CType(_missingValues.SelectedIndex, Boreholes.SondeoAssayConversion)
        settings.OtherNonNumeric = CType(_otherValues.SelectedIndex, Boreholes.SondeoAssayConversion)
        Return settings
    End Function

    Private Sub UpdateValueSummary(values As Boreholes.SondeoAssaySpecialValues)
        _valuesSummary.Text = T("SpecialValuesSummary", values.BelowDetection, values.BelowExamples, values.NotAnalyzed, values.MissingExamples, values.OtherText, values.OtherExamples)
    End Sub

    ''' <summary>
    ''' Invalida el resultado cuando la metadata de retorno cambia en el mapeo previo.
    ''' </summary>
    Private Sub ElementMetadataChanged()
        If Not _updating Then
            ' Only the result is dropped; the review tabs stay visible but Import is disabled
            ' until the preview is recalculated.
            _result = Nothing
            _status.Text = T("MetadataChanged")
            UpdateButtons()
        End If
    End Sub

    Private Function ErrorText(message As String) As String
        If message = "ImportPreviewBlocked" Then Return RT("BlockedHelp")
        ' Node-transfer texts are tried first with the whole message, detail included.
        If _nodeTransfer IsNot Nothing Then
            Dim localized = NT(message)
            If localized <> message Then Return localized
        End If
        ' Messages may be "key:detail". The split keeps at most two parts so colons inside the
        ' detail survive. For example, "Key:hole A1:2" looks up "Key" and appends ": hole A1:2".
        Dim part = message.Split({":"c}, 2)
        ' A lookup that returns its key unchanged counts as missing, and the next localizer is
        ' tried. If none knows the key, the original message is returned whole.
        Dim text = T(part(0))
        If text = part(0) Then text = BlockTableImportDialog.T(part(0))
        If text = part(0) Then text = DT(part(0))
        Return If(text = part(0), message, text & If(part.Length > 1, ": " & part(1), ""))
    End Function

    ''' <summary>
    ''' Bumping the generation before anything else means a task that finishes after this point sees
    ''' a newer generation and does not report. If work is still running, the close is cancelled and
    ''' repeated by EndWork once the task ends.
    ''' </summary>
    Protected Overrides Sub OnClosing(e As System.ComponentModel.CancelEventArgs)
        ' Las tareas asíncronas dejan de reportar al cerrar la ventana.
        System.Threading.Interlocked.Increment(_databaseGeneration)
        ' This close is deferred: the token is cancelled and _closeWhenDone makes EndWork call
        ' Close again. By then _cancelSource is Nothing, so the second close goes through.
        If _cancelSource IsNot Nothing Then
            _closeWhenDone = True
            _cancelSource.Cancel()
            e.Cancel = True
        End If
        MyBase.OnClosing(e)
    End Sub

    Private Sub ModernizeWorkspace(buttons As WrapPanel, files As DockPanel, inputs As StackPanel, mapping As DockPanel, options As StackPanel, preview As DockPanel, summary As ScrollViewer)
        files.Children.Clear()
        ' inputs is detached from its old ScrollViewer before it is wrapped again. A WPF element
        ' can have only one logical parent, and re-parenting it otherwise throws.
        Dim filesHost = TryCast(inputs.Parent, ScrollViewer)
        If filesHost IsNot Nothing Then filesHost.Content = Nothing
        _filesCard = ImportCard("Files", WorkspaceScroll(inputs))
        _filesWorkspace = ImportColumns(ImportCard("Destination", WorkspaceScroll(_destinationHost)), _filesCard, 0.34)
        files.Children.Add(_filesWorkspace)
        mapping.Children.Clear()
        _mappingTabs.SetResourceReference(BackgroundProperty, "DialogCardBrush")
        _previewTabs.SetResourceReference(BackgroundProperty, "DialogCardBrush")
        mapping.Children.Add(ImportColumns(ImportCard("DrillholeOptions", WorkspaceScroll(options)), ImportCard("Columns", _mappingTabs), 0.36))
        preview.Children.Clear()
        ' Releases _summary from its old host before WorkspaceScroll wraps it.
        summary.Content = Nothing
        preview.Children.Add(ImportColumns(ImportCard("Summary", WorkspaceScroll(_summary)), ImportCard("Review", _previewTabs), 0.3))
        FinishImportWorkspace("DrillholeIntro", _tabs, _status, _progress, buttons)
        FitImportOptions(options)
    End Sub

    ''' <summary>
    ''' Mantiene los textos largos de elección dentro de la columna de opciones.
    ''' </summary>
    Private Sub FitImportOptions(options As StackPanel)
        ' Removes the minimum width so the dip combo can shrink to the options column.
        _dip.MinWidth = 0
        For Each combo In {_dip, _angle, _belowValues, _missingValues, _otherValues}
            Dim text As New FrameworkElementFactory(GetType(TextBlock))
            ' A path-less Binding shows the item itself, wrapped at 260 pixels, so long choices do
            ' not widen the column.
            text.SetBinding(TextBlock.TextProperty, New Binding)
            text.SetValue(TextBlock.TextWrappingProperty, TextWrapping.Wrap)
            text.SetValue(MaxWidthProperty, 260.0)
            combo.ItemTemplate = New DataTemplate With {.VisualTree = text}
            combo.HorizontalContentAlignment = HorizontalAlignment.Stretch
        Next
        WrapOptionCaptions(options)
    End Sub

    ''' <summary>
    ''' Hace que los carteles de opciones ocupen el ancho de su columna.
    ''' </summary>
    Private Shared Sub WrapOptionCaptions(parent As DependencyObject)
        ' Recurses through the whole logical tree, so nested captions wrap too, not only direct
        ' children.
        If TypeOf parent Is TextBlock Then CType(parent, TextBlock).TextWrapping = TextWrapping.Wrap
        For Each child In LogicalTreeHelper.GetChildren(parent).OfType(Of DependencyObject)()
            WrapOptionCaptions(child)
        Next
    End Sub

    ''' <summary>
    ''' Oculta la tarjeta de archivos y deja el destino con todo el ancho disponible.
    ''' </summary>
    Private Sub ShowNodeTransferWorkspace()
        _filesCard.Visibility = Visibility.Collapsed
        ' The destination card is assumed to be child 0 and column 0; the files column gets zero
        ' width so the destination takes the full width.
        _filesWorkspace.ColumnDefinitions(0).Width = New GridLength(1, GridUnitType.Star)
        _filesWorkspace.ColumnDefinitions(1).Width = New GridLength(0)
        CType(_filesWorkspace.Children(0), FrameworkElement).Margin = New Thickness(0)
    End Sub

    Private Sub ShowDatabaseReview()
        If _databaseReview Is Nothing Then Exit Sub
        Dim root = New DockPanel
        Dim header As New TextBlock With {
            .Text = RT("Help") & Environment.NewLine & String.Join(" · ", _databaseReview.Rows.GroupBy(Function(r) r.Action).Select(Function(g) RT(g.Key) & ": " & g.Count().ToString("N0"))),
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(8)
        }
        DockPanel.SetDock(header, Dock.Top)
        root.Children.Add(header)
        Dim reviewGrid = TableGrid()
        reviewGrid.IsReadOnly = True
        For Each columnKey In {"Action", "Kind", "Hole", "Key", "Existing", "Incoming", "Detail"}
            Dim textStyle As New Style(GetType(TextBlock))
            textStyle.Setters.Add(New Setter(TextBlock.ForegroundProperty, Brushes.Black))
            textStyle.Setters.Add(New Setter(TextBlock.TextWrappingProperty, TextWrapping.Wrap))
            ' The tooltip shows the same value so wrapped or cut text can still be read whole.
            textStyle.Setters.Add(New Setter(ToolTipProperty, New Binding(columnKey)))
            reviewGrid.Columns.Add(New DataGridTextColumn With {
                .Header = RT(columnKey),
                .Binding = New Binding(columnKey),
                .Width = New DataGridLength(If(columnKey = "Existing" OrElse columnKey = "Incoming" OrElse columnKey = "Detail", 240, If(columnKey = "Action" OrElse columnKey = "Kind", 170, 120))),
                .ElementStyle = textStyle
            })
        Next
        ' A cell style colours every cell, so the whole row takes the colour.
        Dim rowStyle As New Style(GetType(DataGridCell))
        ' Delete and Blocked share red; Reference and Reuse share blue; Unchanged and Skipped
        ' share grey.
        For Each rule In {("Add", "#DCFCE7"), ("Update", "#FEF3C7"), ("Delete", "#FEE2E2"), ("Blocked", "#FEE2E2"), ("Reference", "#DBEAFE"), ("Reuse", "#DBEAFE"), ("Unchanged", "#F1F5F9"), ("Skipped", "#F1F5F9")}
            ' Triggers match Code, the untranslated action, so the colours do not depend on the
            ' display language.
            Dim rowTrigger As New DataTrigger With {.Binding = New Binding("Code"), .Value = rule.Item1}
            rowTrigger.Setters.Add(New Setter(Control.BackgroundProperty, CType(New BrushConverter().ConvertFromString(rule.Item2), Brush)))
            rowTrigger.Setters.Add(New Setter(Control.ForegroundProperty, Brushes.Black))
            rowStyle.Triggers.Add(rowTrigger)
        Next
        reviewGrid.CellStyle = rowStyle
        Dim preview = _databaseReview.Rows.Select(Function(r) New With {
            .Code = r.Action,
            .Action = RT(r.Action),
            .Kind = RT(r.Kind),
            .Hole = r.Hole,
            .Key = r.Key,
            .Existing = r.Existing,
            .Incoming = r.Incoming,
            .Detail = If(r.Detail.Length = 0, "", RT(r.Detail))
        }).ToList()
        ' These anonymous objects must keep the same property names, order and types as the review
        ' rows. Only then are they the same type, so AddRange accepts them.
        preview.AddRange(_skippedReferences.Select(Function(key) New With {
            .Code = "Skipped",
            .Action = RT("Skipped"),
            .Kind = RT("Collar"),
            .Hole = key,
            .Key = key,
            .Existing = "",
            .Incoming = "",
            .Detail = RT("SkipDetail")
        }))
        reviewGrid.ItemsSource = preview
        root.Children.Add(reviewGrid)
        ' Inserted first and selected so the review opens ahead of the other preview tabs.
        _previewTabs.Items.Insert(0, New TabItem With {.Header = RT("Title"), .Content = root})
        _previewTabs.SelectedIndex = 0
    End Sub

End Class
