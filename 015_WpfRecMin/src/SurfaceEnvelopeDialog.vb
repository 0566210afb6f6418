' Builds a dialog in which the user picks two surface or triangle sources, chooses upper or lower,
' sets cleanup, vertical-face and colour options, and then generates an envelope surface from
' them. The constructor builds every control in code, fills both combo boxes from one shared
' source list, and restores the saved options. GenerateEnvelope checks the input and prepares
' capture delegates on the UI thread. It then runs the capture and SurfaceEnvelope.Generate on a
' worker task and adds the result back on the UI thread. _cancellation, _completed and
' _lastCommand are shared by SetBusy, UndoResult and the Closing handler to decide what is allowed
' at each moment.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports GarmeRen
Imports GalvaRo.Lines
Imports GalvaRo.Surfaces
Imports RMFreeCore.Localization
Imports RMFreeCore.Geometry.Triangulation
Imports MelviLor
Imports MelviLor.ModeloGeometria

Partial Public Class SurfaceEnvelopeDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Combo box item: the boxes show Name through DisplayMemberPath, and the code compares and
    ''' uses Reference.
    ''' </summary>
    Public Class Choice
        Public Property Name As String
        Public Property Reference As EntityRef
    End Class

    ''' <summary>
    ''' Looks keys up in the "SurfaceEnvelope" localization section and passes args through for
    ''' formatting, so the dialog's status texts use this helper.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("SurfaceEnvelope", key, args)
    End Function

    Private ReadOnly _modelColor As ModelColorButton
    Private ReadOnly _sourceColors As New CheckBox With {.Margin = New Thickness(0, 5, 0, 5)}
    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _refresh As Action(Of Integer)
    Private ReadOnly _preferences As SurfaceEnvelopePreferences
    Private ReadOnly _first As New ComboBox With {.Margin = New Thickness(0, 4, 0, 12), .MinWidth = 400, .DisplayMemberPath = "Name"}
    Private ReadOnly _second As New ComboBox With {.Margin = New Thickness(0, 4, 0, 12), .MinWidth = 400, .DisplayMemberPath = "Name"}
    Private ReadOnly _upper As New RadioButton With {.GroupName = "Side", .IsChecked = True, .Margin = New Thickness(0, 5, 12, 5)}
    Private ReadOnly _lower As New RadioButton With {.GroupName = "Side", .Margin = New Thickness(0, 5, 12, 5)}
    Private ReadOnly _hide As New CheckBox With {.IsChecked = True, .Margin = New Thickness(0, 10, 0, 10)}
    Private ReadOnly _clean As New CheckBox With {.IsChecked = True, .Margin = New Thickness(0, 4, 0, 10)}
    Private ReadOnly _omitVertical As New CheckBox With {.Margin = New Thickness(0, 4, 0, 6)}
    Private ReadOnly _start As New Button With {.MinWidth = 120, .Padding = New Thickness(8), .Margin = New Thickness(4)}
    Private ReadOnly _close As New Button With {.MinWidth = 90, .Padding = New Thickness(8), .Margin = New Thickness(4)}
    Private ReadOnly _undo As New Button With {.MinWidth = 90, .Padding = New Thickness(8), .Margin = New Thickness(4), .IsEnabled = False}
    ''' <summary>
    ''' Holds the command that produced the last result, so undo can first check that it is still
    ''' the next command to undo.
    ''' </summary>
    Private _lastCommand As IEditCommand
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 8)}
    Private ReadOnly _progress As New ProgressBar With {.Height = 18, .Minimum = 0, .Maximum = 100}
    ''' <summary>
    ''' Not Nothing exactly while a generation is running; the guards and the Closing handler use it
    ''' as the busy flag.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' _closeRequested lets the window close itself once a cancelled run ends; _completed locks the
    ''' inputs after a success until it is undone.
    ''' </summary>
    Private _closeRequested, _completed As Boolean

    Public Sub New(project As ProyectoGeom, refresh As Action(Of Integer), Optional preferences As SurfaceEnvelopePreferences = Nothing)
        _project = project
        _refresh = refresh
        _preferences = If(preferences, New SurfaceEnvelopePreferences(Nothing))
        Title = T("Title")
        Width = 580
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        _first.Foreground = Brushes.Black
        _second.Foreground = Brushes.Black
        Dim panel As New StackPanel With {.Margin = New Thickness(18)}
        panel.Children.Add(New TextBlock With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 12)})
        panel.Children.Add(New TextBlock With {.Text = T("First")})
        panel.Children.Add(_first)
        panel.Children.Add(New TextBlock With {.Text = T("Second")})
        panel.Children.Add(_second)
        ' Both combo boxes share this one list, so equal selections are the same object; each
        ' label is a localized "Surface" or "Triangle" pattern filled with the group name.
        Dim sources = SurfaceEnvelopeOperations.Sources(project).Select(Function(reference) New Choice With {.Reference = reference, .Name = T(If(reference.Tipo = TipoEntidad.Superficie, "Surface", "Triangle"), project.GetGroup(reference.Tipo, reference.GroupIndex).Name)}).ToList
        _first.ItemsSource = sources
        _second.ItemsSource = sources
        ' Preselects from the project's current selection, keeping only entities that are valid
        ' sources, in selection order.
        Dim selected = project.SelectedEntities.Where(Function(e) sources.Any(Function(c) c.Reference.Equals(e))).ToArray
        _first.SelectedItem = If(selected.Length > 0, sources.First(Function(c) c.Reference.Equals(selected(0))), sources.FirstOrDefault)
        ' With fewer than two selected sources, the second box takes the first list item that is
        ' not the first choice; with an empty list both stay Nothing, and GenerateEnvelope later
        ' reports ChooseTwo.
        _second.SelectedItem = If(selected.Length > 1, sources.First(Function(c) c.Reference.Equals(selected(1))), sources.FirstOrDefault(Function(c) c IsNot _first.SelectedItem))
        _upper.Content = T("Upper")
        _lower.Content = T("Lower")
        For Each item As Control In {_upper, _lower, _hide, _clean, _omitVertical}
            item.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        Next
        panel.Children.Add(_upper)
        panel.Children.Add(_lower)
        _hide.Content = T("HideSources")
        panel.Children.Add(_hide)
        _clean.Content = T("CleanGeometry")
        _clean.ToolTip = T("CleanHint")
        panel.Children.Add(_clean)
        _omitVertical.Content = T("OmitVerticalFaces")
        _omitVertical.ToolTip = T("OmitVerticalHint")
        panel.Children.Add(_omitVertical)
        panel.Children.Add(New TextBlock With {.Text = T("OmitVerticalHint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(20, 0, 0, 6)})
        _sourceColors.Content = LocalizationService.T("ModelAppearance", "AutomaticColors")
        _sourceColors.ToolTip = LocalizationService.T("ModelAppearance", "AutomaticColorsHint")
        _sourceColors.IsChecked = ModelColors.Read("UseSourceColors", 1) = 1
        panel.Children.Add(_sourceColors)
        _modelColor = ModelColorButton.AddTo(panel, ModelColors, System.Drawing.Color.SandyBrown.ToArgb, "Model")
        _modelColor.IsEnabled = _sourceColors.IsChecked <> True
        ' The checkbox setting is saved at once on click, not with the other options, and toggles
        ' the manual colour button.
        AddHandler _sourceColors.Click, Sub()
                                            ModelColors.Save("UseSourceColors", If(_sourceColors.IsChecked = True, 1, 0))
                                            _modelColor.IsEnabled = _sourceColors.IsChecked <> True
                                        End Sub
        panel.Children.Add(_status)
        panel.Children.Add(_progress)
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 10, 0, 0)}
        _start.Content = T("Start")
        _close.Content = T("Close")
        _undo.Content = T("Undo")
        buttons.Children.Add(_undo)
        buttons.Children.Add(_start)
        buttons.Children.Add(_close)
        panel.Children.Add(buttons)
        Me.Content = panel
        ' Saved options override the defaults set in the field initializers, so those defaults
        ' only show before this point.
        Dim options = _preferences.GetOptions
        _upper.IsChecked = options.Upper
        _lower.IsChecked = Not options.Upper
        _hide.IsChecked = options.HideSources
        _clean.IsChecked = options.CleanGeometry
        _omitVertical.IsChecked = options.OmitVerticalFaces
        SetPrimaryAction(_start)
        AddHandler _start.Click, AddressOf GenerateEnvelope
        AddHandler _close.Click, Sub() Close()
        AddHandler _undo.Click, AddressOf UndoResult
        ' Options are saved on close as well as at each start, so choices persist even when
        ' nothing is generated.
        AddHandler Closed, Sub() RememberOptions()
        ' While a run is active, closing becomes a cancel request: the close is refused for now,
        ' and GenerateEnvelope's Finally block calls Close again once the worker has stopped.
        AddHandler Closing, Sub(sender, e)
                                If _cancellation IsNot Nothing Then
                                    _closeRequested = True
                                    _cancellation.Cancel()
                                    _status.Text = T("Canceling")
                                    e.Cancel = True
                                End If
                            End Sub
    End Sub

    Private Sub UndoResult(sender As Object, e As RoutedEventArgs)
        ' Undo runs only when idle, after a success, and when the result's command is still at the
        ' top of the undo stack, so an unrelated later edit is never reverted; Undo itself is
        ' called last, only if all other checks pass.
        If _cancellation IsNot Nothing OrElse Not _completed OrElse Not _project.CommandManager.IsNextUndo(_lastCommand) OrElse Not _project.Undo Then Return
        _completed = False
        _lastCommand = Nothing
        Dim first = TryCast(_first.SelectedItem, Choice)
        Dim second = TryCast(_second.SelectedItem, Choice)
        ' Restores the two sources as the project selection, which the result had replaced.
        If first IsNot Nothing AndAlso second IsNot Nothing Then _project.SetSelection({first.Reference, second.Reference})
        ' Passes -1 where GenerateEnvelope passes the new result's index, since no result is left.
        _refresh(-1)
        SetBusy(False)
        _status.Text = T("Undone")
    End Sub

    ''' <summary>
    ''' Only IO and access failures while writing preferences are swallowed, so they cannot
    ''' interrupt starting a run or closing the window.
    ''' </summary>
    Private Sub RememberOptions()
        Try
            _preferences.SaveOptions(_upper.IsChecked, _hide.IsChecked, _clean.IsChecked, _omitVertical.IsChecked)
        Catch ex As IOException
        Catch ex As UnauthorizedAccessException
        End Try
    End Sub

    ''' <summary>
    ''' Every input follows _first.IsEnabled, which is off while busy or after a success, so one
    ''' dialog yields at most one result until it is undone; the close button reads Cancel while
    ''' busy.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean)
        _undo.IsEnabled = Not busy AndAlso _completed AndAlso _project.CommandManager.IsNextUndo(_lastCommand)
        _first.IsEnabled = Not busy AndAlso Not _completed
        _second.IsEnabled = _first.IsEnabled
        _upper.IsEnabled = _first.IsEnabled
        _lower.IsEnabled = _first.IsEnabled
        _hide.IsEnabled = _first.IsEnabled
        _clean.IsEnabled = _first.IsEnabled
        _omitVertical.IsEnabled = _first.IsEnabled
        _sourceColors.IsEnabled = _first.IsEnabled
        _modelColor.IsEnabled = _first.IsEnabled AndAlso _sourceColors.IsChecked <> True
        _start.IsEnabled = _first.IsEnabled
        _close.Content = T(If(busy, "Cancel", "Close"))
        _progress.IsIndeterminate = busy
    End Sub

    Private Async Sub GenerateEnvelope(sender As Object, e As RoutedEventArgs)
        ' Guards against a second start while running or after a success.
        If _cancellation IsNot Nothing OrElse _completed Then Return
        RememberOptions()
        Dim first = TryCast(_first.SelectedItem, Choice)
        Dim second = TryCast(_second.SelectedItem, Choice)
        If first Is Nothing OrElse second Is Nothing OrElse first.Reference.Equals(second.Reference) Then
            _status.Text = T("ChooseTwo")
            Return
        End If
        ' Recomputes the sources instead of trusting the list built when the dialog opened, so a
        ' choice that no longer qualifies is rejected.
        Dim sources = SurfaceEnvelopeOperations.Sources(_project)
        If Not sources.Contains(first.Reference) OrElse Not sources.Contains(second.Reference) Then
            _status.Text = T("NeedSources")
            Return
        End If
        Dim cleanupReports As New List(Of GeometryCleanupReport)
        Dim operationCancellation As New CancellationTokenSource
        Dim captureFirst, captureSecond As Func(Of ProjectionFace())
        Dim captureResults As Action(Of SurfaceEnvelopeResult, CancellationToken)
        Try
            ' The captures are prepared here on the UI thread and return delegates that the worker
            ' calls later; an ArgumentException message is used as a localization key, and the
            ' token source is disposed because it was never stored.
            captureFirst = SurfaceEnvelopeOperations.Capture(_project, first.Reference, _clean.IsChecked = True, Sub(item) cleanupReports.Add(item), operationCancellation.Token, Nothing)
            captureSecond = SurfaceEnvelopeOperations.Capture(_project, second.Reference, _clean.IsChecked = True, Sub(item) cleanupReports.Add(item), operationCancellation.Token, Nothing)
            captureResults = SurfaceEnvelopeOperations.CaptureSurfaceResults(_project, first.Reference, second.Reference)
        Catch ex As ArgumentException
            operationCancellation.Dispose()
            _status.Text = T(ex.Message)
            Return
        End Try
        ' Control values are read now, on the UI thread, because the worker task must not touch
        ' WPF controls.
        Dim upper = _upper.IsChecked
        Dim hide = _hide.IsChecked
        ' Nothing means keep the source colours; otherwise the chosen ARGB value is used.
        Dim color As Integer? = If(_sourceColors.IsChecked = True, CType(Nothing, Integer?), _modelColor.SelectedColorArgb)
        Dim omitVerticalFaces = _omitVertical.IsChecked
        _cancellation = operationCancellation
        SetBusy(True)
        _status.Text = T("Generating")
        ' Progress is created on the UI thread, so its callback runs there and may update the bar.
        Dim progress As New Progress(Of EnvelopeProgress)(
            Sub(update)
                ' Ignores updates that arrive after this run's Finally block has cleared
                ' _cancellation.
                If _cancellation IsNot operationCancellation Then Return
                _progress.IsIndeterminate = False
                ' For example, Processed 30 of Total 120 gives 25; a Total of 0 is treated as 1,
                ' so there is no division by zero.
                _progress.Value = 100.0 * update.Processed / Math.Max(1, update.Total)
            End Sub)
        Dim createResult As Func(Of SurfaceEnvelopeResult) =
            Function()
                Dim token = operationCancellation.Token
                ' Cancellation is checked before each capture, so a cancel between the two steps
                ' stops the second one.
                token.ThrowIfCancellationRequested()
                Dim firstFaces As ProjectionFace()
                Dim secondFaces As ProjectionFace()
                Try
                    firstFaces = captureFirst()
                    token = operationCancellation.Token
                    token.ThrowIfCancellationRequested()
                    secondFaces = captureSecond()
                Catch ex As ArgumentException When ex.Message = "VerticalFaces"
                    Throw New ArgumentException("MultipleHeights", ex)
                End Try
                Dim result = SurfaceEnvelope.Generate(firstFaces, secondFaces, upper, operationCancellation.Token, progress, omitVerticalFaces)
                captureResults(result, operationCancellation.Token)
                Return result
            End Function
        Try
            ' Passing the token means a run cancelled before it starts ends as
            ' OperationCanceledException without calling createResult.
            Dim result = Await Task.Run(createResult, operationCancellation.Token)
            ' Checks again after the await, so a result that finished just as cancel was pressed
            ' is not added to the project.
            operationCancellation.Token.ThrowIfCancellationRequested()
            Dim firstName = _project.GetGroup(first.Reference.Tipo, first.Reference.GroupIndex).Name
            Dim secondName = _project.GetGroup(second.Reference.Tipo, second.Reference.GroupIndex).Name
            Dim index = SurfaceEnvelopeOperations.AddResult(_project, result, first.Reference, second.Reference, T(If(upper, "UpperName", "LowerName")), T("ContactName", firstName, secondName), hide, T("Command"), color)
            ' Taken straight after AddResult, so it should be the command that added this result.
            _lastCommand = _project.CommandManager.NextUndo
            _completed = True
            _refresh(index)
            _progress.IsIndeterminate = False
            _progress.Value = 100
            _status.Text = T("Finished", result.Triangles.Count, result.Contact.Count)
            If result.OmittedVerticalFaces > 0 Then _status.Text &= Environment.NewLine & T("OmittedVerticalSummary", result.OmittedVerticalFaces)
        Catch ex As OperationCanceledException
            _status.Text = T("Canceled")
        Catch ex As ArgumentException
            ' Known error keys are shown as their own localized messages; any other message is
            ' wrapped in the generic Failed text.
            Dim errors = {"EmptySource", "InvalidGeometry", "VerticalFaces", "MultipleHeights", "EmptyResult", "TooComplex"}
            _status.Text = If(errors.Contains(ex.Message), T(ex.Message), T("Failed", ex.Message))
        Catch ex As Exception
            _status.Text = T("Failed", ex.Message)
        Finally
            ' Runs on every outcome: it adds up duplicates, degenerate, invalid and
            ' unified-coordinate counts over both captures' reports.
            If cleanupReports.Count > 0 Then _status.Text &= Environment.NewLine & T("CleanSummary", cleanupReports.Sum(Function(item) item.Duplicates), cleanupReports.Sum(Function(item) item.Degenerate), cleanupReports.Sum(Function(item) item.Invalid), cleanupReports.Sum(Function(item) item.UnifiedCoordinates))
            ' Clearing the busy flag before SetBusy lets the controls, undo and a pending close
            ' work again.
            _cancellation = Nothing
            operationCancellation.Dispose()
            SetBusy(False)
            If _closeRequested Then Close()
        End Try
    End Sub
End Class
