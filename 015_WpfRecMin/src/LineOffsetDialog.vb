' Lets the user offset a polyline: a copy of the source is shown as edge segments in a preview,
' and the user picks a distance, a side and rounding. Any parameter change throws away the last
' result. The Test button runs LineOffset.Generate on a background task and draws the offset over
' the source edges. Confirm can only accept an offset produced by a successful test. If the window
' is closed during a run, the close is postponed: the Closing handler cancels the run, and
' TestAsync closes the window again once it has finished.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports RMFreeCore.Localization
Imports GarmeRen
Imports GalvaRo.Earthworks.BenchedSurface
Imports GalvaRo.Lines

''' <summary>
''' Generates a polyline parallel to a source polyline and shows it in the preview.
''' </summary>
Public Class LineOffsetDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' The dialog works on the object returned by Clone rather than on the caller's instance.
    ''' </summary>
    Private ReadOnly _source As OrderedPolyline3D
    ''' <summary>
    ''' Built once in the constructor, one segment per source edge, and passed as the background to
    ''' every preview instance.
    ''' </summary>
    Private ReadOnly _segments As SurfaceSegment()
    ''' <summary>
    ''' Starts at 1 so Test is enabled on opening; the width and margin set here are replaced in
    ''' BuildPilotInterface.
    ''' </summary>
    Private ReadOnly _distance As New TextBox With {.Text = "1", .Width = 100, .Margin = New Thickness(8, 0, 16, 0)}
    Private ReadOnly _side As New ComboBox With {.MinWidth = 130, .Margin = New Thickness(8, 0, 16, 0)}
    Private ReadOnly _rounded As New CheckBox With {.VerticalAlignment = VerticalAlignment.Center}
    Private ReadOnly _test As New Button
    Private ReadOnly _confirm As New Button
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 0)}
    Private ReadOnly _surface As New Border With {.BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(1), .Margin = New Thickness(0, 12, 0, 0)}
    ''' <summary>
    ''' Replaced by a new instance after each successful test.
    ''' </summary>
    Private _preview As SurfaceBoundaryPreview
    ''' <summary>
    ''' Holds an offset only between a successful test and the next parameter change; Confirm
    ''' depends on it.
    ''' </summary>
    Private _result As OrderedPolyline3D
    ''' <summary>
    ''' True while TestAsync is running; it disables the inputs and makes closing deferred.
    ''' </summary>
    Private _busy As Boolean
    ''' <summary>
    ''' Set when a close arrives mid-run, so the Finally block of TestAsync can close the window
    ''' afterwards.
    ''' </summary>
    Private _closeRequested As Boolean
    ''' <summary>
    ''' Exists only while a run is in progress; it is created and disposed by TestAsync.
    ''' </summary>
    Private _cancellation As System.Threading.CancellationTokenSource

    ''' <summary>
    ''' Creates the parameter and preview interface.
    ''' </summary>
    Private Function BuildPilotInterface(closed As Boolean, ByRef fit As Button, ByRef cancel As Button) As UIElement
        ' The constructor calls this after setting 740 by 480, so these larger minimums are the
        ' ones that apply.
        Me.MinWidth = 780
        Me.MinHeight = 540

        Dim pilotGrid As New DockPanel With {.Margin = New Thickness(24)}
        Dim pilotHeader As New Border With {
            .BorderThickness = New Thickness(3, 0, 0, 0),
            .Padding = New Thickness(14, 0, 0, 0),
            .Margin = New Thickness(0, 0, 0, 22)
        }
        Dim pilotHeaderContent As New StackPanel
        pilotHeaderContent.Children.Add(Localized(New TextBlock With {.FontSize = 11, .Opacity = 0.65, .Margin = New Thickness(0, 0, 0, 4)},
                                            TextBlock.TextProperty, "LineOffset", "Category"))
        pilotHeaderContent.Children.Add(Localized(New TextBlock With {.FontSize = 25, .FontWeight = FontWeights.SemiBold},
                                            TextBlock.TextProperty, "LineOffset", "Heading"))
        pilotHeaderContent.Children.Add(Localized(New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Opacity = 0.75, .Margin = New Thickness(0, 8, 0, 0)},
                                                  TextBlock.TextProperty, "LineOffset", If(closed, "ClosedHint", "OpenHint")))
        pilotHeader.Child = pilotHeaderContent
        pilotHeader.SetResourceReference(Border.BorderBrushProperty, "ParameterAccentBrush")
        DockPanel.SetDock(pilotHeader, Dock.Top)
        pilotGrid.Children.Add(pilotHeader)

        Dim actionPanel As New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right}
        ' The cancel and fit buttons are created here and returned ByRef so the constructor can
        ' attach their Click handlers.
        cancel = Localized(New Button With {.IsCancel = True}, ContentControl.ContentProperty, "SurfaceBoundary", "Cancel")
        Localize(_test, ContentControl.ContentProperty, "SurfaceBoundary", "Test")
        Localize(_confirm, ContentControl.ContentProperty, "SurfaceBoundary", "Confirm")
        _confirm.SetResourceReference(FrameworkElement.StyleProperty, "DialogPrimaryButtonStyle")
        ' Enter triggers Confirm, but its handler still refuses while busy or when there is no
        ' result.
        _confirm.IsDefault = True
        For Each actionButton As Button In New Button() {cancel, _test, _confirm}
            actionButton.MinWidth = 100
            actionButton.Margin = New Thickness(8, 0, 0, 0)
            actionPanel.Children.Add(actionButton)
        Next
        Dim actionBar As New Border With {
            .Child = actionPanel,
            .BorderThickness = New Thickness(0, 1, 0, 0),
            .Padding = New Thickness(0, 16, 0, 0),
            .Margin = New Thickness(0, 20, 0, 0)
        }
        actionBar.SetResourceReference(Border.BorderBrushProperty, "ParameterBorderBrush")
        DockPanel.SetDock(actionBar, Dock.Bottom)
        pilotGrid.Children.Add(actionBar)

        Dim pilotBody As New Grid
        ' Three columns: a fixed 250 for parameters, a 16 gap, and the rest for the preview.
        pilotBody.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(250)})
        pilotBody.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(16)})
        pilotBody.ColumnDefinitions.Add(New ColumnDefinition)

        Dim parameterPanel As New StackPanel
        parameterPanel.Children.Add(Localized(New TextBlock With {.FontSize = 16, .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 0, 0, 22)},
                                              TextBlock.TextProperty, "DialogDesign", "Parameters"))
        parameterPanel.Children.Add(Localized(New TextBlock With {.TextWrapping = TextWrapping.Wrap, .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 0, 0, 7)},
                                              TextBlock.TextProperty, "LineOffset", "Distance"))
        ' NaN sets the width back to automatic, overriding the initial 100 so the box fills the
        ' parameter column.
        _distance.Width = Double.NaN
        _distance.Margin = New Thickness(0, 0, 0, 20)
        parameterPanel.Children.Add(_distance)
        parameterPanel.Children.Add(Localized(New TextBlock With {.FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 0, 0, 7)},
                                              TextBlock.TextProperty, "LineOffset", "Side"))
        _side.Margin = New Thickness(0, 0, 0, 16)

        ' Index 0 and index 1 must stay in this order, because TestAsync maps SelectedIndex 0 to
        ' Exterior or Left and every other index to Interior or Right.
        _side.Items.Add(LocalizedChoice("LineOffset", If(closed, "Exterior", "Left")))
        _side.Items.Add(LocalizedChoice("LineOffset", If(closed, "Interior", "Right")))
        _side.SelectedIndex = 0
        parameterPanel.Children.Add(_side)
        Localize(_rounded, ContentControl.ContentProperty, "LineOffset", "Rounded")
        parameterPanel.Children.Add(_rounded)
        _status.FontSize = 12
        _status.Margin = New Thickness(0, 20, 0, 0)
        parameterPanel.Children.Add(_status)

        Dim parameterScrollViewer As New ScrollViewer With {.Content = parameterPanel, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        pilotBody.Children.Add(DialogCard(parameterScrollViewer, 18))

        Dim previewPanel As New DockPanel
        Dim previewHeader As New DockPanel With {.Margin = New Thickness(0, 0, 0, 14)}
        fit = Localized(New Button With {.Padding = New Thickness(10, 5, 10, 5), .MinHeight = 30},
                        ContentControl.ContentProperty, "SurfaceBoundary", "FitPreview")
        DockPanel.SetDock(fit, Dock.Right)
        previewHeader.Children.Add(fit)
        previewHeader.Children.Add(Localized(New TextBlock With {.FontSize = 16, .FontWeight = FontWeights.SemiBold, .VerticalAlignment = VerticalAlignment.Center},
                                             TextBlock.TextProperty, "DialogDesign", "Preview"))
        DockPanel.SetDock(previewHeader, Dock.Top)
        previewPanel.Children.Add(previewHeader)
        Dim legend = Localized(New TextBlock With {.TextWrapping = TextWrapping.Wrap, .FontSize = 12, .Opacity = 0.75, .Margin = New Thickness(0, 12, 0, 0)},
                               TextBlock.TextProperty, "LineOffset", "Legend")
        DockPanel.SetDock(legend, Dock.Bottom)
        previewPanel.Children.Add(legend)

        _surface.Margin = New Thickness(0)
        _surface.CornerRadius = New CornerRadius(5)
        _surface.SetResourceReference(Border.BorderBrushProperty, "ParameterBorderBrush")
        ' The first preview shows only the source edges; no offset has been computed yet.
        _preview = New SurfaceBoundaryPreview(_segments, Nothing)
        _surface.Child = _preview
        ' The callback reads the _preview field each time it runs, so it redraws whichever
        ' instance TestAsync installed last.
        BindModelPreview(_surface, Sub() _preview.InvalidateVisual())
        previewPanel.Children.Add(_surface)

        Dim preview = DialogCard(previewPanel, 18)
        Grid.SetColumn(preview, 2)
        pilotBody.Children.Add(preview)
        pilotGrid.Children.Add(pilotBody)
        Return pilotGrid
    End Function

    ''' <summary>
    ''' Gets the successful result.
    ''' </summary>
    Public ReadOnly Property Result As OrderedPolyline3D
        Get
            Return _result
        End Get
    End Property

    ''' <summary>
    ''' Gets a translated label from the line offset settings.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("LineOffset", key, args)
    End Function

    ''' <summary>
    ''' Creates the dialog for a polyline.
    ''' </summary>
    Public Sub New(source As OrderedPolyline3D)
        _source = source.Clone
        ' The end index wraps with Mod Count, so when EdgeCount equals Count the last edge closes
        ' the ring. For example, with 4 vertices, edge 3 runs from vertex 3 back to vertex 0. When
        ' EdgeCount is smaller the wrap never occurs.
        _segments = Enumerable.Range(0, source.EdgeCount).Select(Function(i) New SurfaceSegment() With {
            .StartPoint = source.Vertices(i),
            .EndPoint = source.Vertices((i + 1) Mod source.Count)
        }).ToArray

        Localize(Me, Window.TitleProperty, "LineOffset", "Menu")
        Width = 900
        Height = 650
        MinWidth = 740
        MinHeight = 480
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        UseRecMinDialogStyle()
        FontSize = 13

        Dim fit As Button = Nothing
        Dim cancel As Button = Nothing
        ' The interface is built before any handler is attached, so setting SelectedIndex during
        ' the build does not call ParametersChanged.
        Content = BuildPilotInterface(source.IsClosed, fit, cancel)
        AddHandler fit.Click, Sub() _preview.Fit()
        AddHandler _test.Click, Async Sub() Await TestAsync()
        AddHandler _confirm.Click, Sub()
                                       ' Guards against Enter or a stale click reaching Confirm
                                       ' when no current result exists.
                                       If _busy OrElse _result Is Nothing Then Return
                                       DialogResult = True
                                   End Sub
        AddHandler cancel.Click, Sub() Close()
        AddHandler _distance.TextChanged, Sub() ParametersChanged()
        AddHandler _side.SelectionChanged, Sub() ParametersChanged()
        ' Both events are needed because a CheckBox reports checking and unchecking separately.
        AddHandler _rounded.Checked, Sub() ParametersChanged()
        AddHandler _rounded.Unchecked, Sub() ParametersChanged()
        ' A close during a run is cancelled and turned into a cancellation request. This also
        ' covers the Cancel button, which calls Close.
        AddHandler Closing, Sub(sender As Object, e As System.ComponentModel.CancelEventArgs)
                                If Not _busy Then Return
                                e.Cancel = True
                                _closeRequested = True
                                _cancellation.Cancel()
                            End Sub
        ' Sets the starting state: Test is enabled because "1" is valid, and Confirm is disabled
        ' because there is no result yet.
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Reads the distance parameter.
    ''' </summary>
    Private Function ReadDistance(ByRef value As Double) As Boolean
        ' Commas become periods before an invariant parse, so "2,5" reads as 2.5 and " 3 " reads
        ' as 3. Infinity, NaN, zero and negative values are rejected.
        Return Double.TryParse(_distance.Text.Trim.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, value) AndAlso
               IsFinite(value) AndAlso value > 0
    End Function

    ''' <summary>
    ''' Clears the preview after a parameter change.
    ''' </summary>
    Private Sub ParametersChanged()
        ' Clearing the result stops Confirm from accepting an offset computed with different
        ' parameters.
        _result = Nothing
        _preview.SetLoops({})
        _status.Text = ""
        UpdateButtons()
    End Sub

    ''' <summary>
    ''' Enables valid actions.
    ''' </summary>
    Private Sub UpdateButtons()
        ' Inputs are locked while busy, so the values shown stay those of the running calculation.
        _distance.IsEnabled = Not _busy
        _side.IsEnabled = Not _busy
        _rounded.IsEnabled = Not _busy
        Dim value As Double
        ' Test is enabled only when the current text passes ReadDistance; the parsed value itself
        ' is discarded.
        _test.IsEnabled = Not _busy AndAlso ReadDistance(value)
        _confirm.IsEnabled = Not _busy AndAlso _result IsNot Nothing
    End Sub

    ''' <summary>
    ''' Generates and previews the parallel polyline.
    ''' </summary>
    Private Async Function TestAsync() As Task
        Dim distance As Double
        ' Repeated clicks are ignored while a run is active.
        If _busy OrElse Not ReadDistance(distance) Then Return
        ' The meaning of the combo box index depends on whether the source is closed, matching the
        ' labels added in BuildPilotInterface.
        Dim side As LineOffsetSide = If(_source.IsClosed,
                                       If(_side.SelectedIndex = 0, LineOffsetSide.Exterior, LineOffsetSide.Interior),
                                       If(_side.SelectedIndex = 0, LineOffsetSide.Left, LineOffsetSide.Right))
        ' An indeterminate check state counts as not rounded.
        Dim rounded = _rounded.IsChecked.GetValueOrDefault
        ' All parameters are read above on the UI thread before the background task starts.
        _busy = True
        _result = Nothing
        ' Each run gets its own token source, so the Closing handler cancels only the current run.
        _cancellation = New System.Threading.CancellationTokenSource
        UpdateButtons()
        _status.Text = T("Calculating")

        Try
            ' LineOffset.Generate runs on the thread pool and receives the token. The continuation
            ' resumes on the UI thread before any controls are touched.
            Dim offset = Await Task.Run(Function() LineOffset.Generate(_source, distance, side, rounded, _cancellation.Token))
            ' Discards an offset that finished after cancellation was requested, so a pending
            ' close never stores a result.
            _cancellation.Token.ThrowIfCancellationRequested()
            Dim [loop] = offset.Vertices.ToList
            ' For a closed offset the first point is appended so the preview draws the loop
            ' closed; for example 4 vertices give 5 points. _result keeps the offset as returned.
            If offset.IsClosed Then [loop].Add([loop](0))
            _preview = New SurfaceBoundaryPreview(_segments, [loop])
            _preview.SetLoops({[loop].ToArray})
            _surface.Child = _preview
            _result = offset
            ' The count passed to the message is the vertex count of the offset, without the
            ' appended point.
            _status.Text = T("Ready", offset.Count)
        Catch ex As OperationCanceledException
            ' _result stays Nothing here, so Confirm remains disabled.
            _status.Text = T("Canceled")
        Catch ex As ArgumentException
            ' ArgumentException is caught before the general handler and is reported as invalid
            ' geometry.
            _preview.SetLoops({})
            _status.Text = T("InvalidGeometry")
        Catch ex As Exception
            _preview.SetLoops({})
            _status.Text = T("Failed")
        Finally
            ' _busy is reset before Close is called, so the Closing handler lets this second close
            ' go through instead of deferring it again.
            _busy = False
            _cancellation.Dispose()
            _cancellation = Nothing
            UpdateButtons()
            If _closeRequested Then Close()
        End Try
    End Function
End Class
