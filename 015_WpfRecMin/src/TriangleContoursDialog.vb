' Offers the user a source, either a triangulated surface group or a TIFF raster, and generates
' contour lines from it on a thread-pool task. Raster sources come from the project's raster
' groups or from a file picked on disk. The constructor builds the choice list, and selection
' changes flow through UpdateBounds and SetBusy to refresh captions, default origin and enabled
' fields. Start sends surfaces to TriangleContours.Generate and rasters to
' RasterContourOperations.Generate, and the result is added to the project before _refresh is
' called with its index. The _cancellation field is the shared busy marker: Start, color choice,
' closing and progress reports all check it, and each run's Finally block clears it.
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports MelviLor
Imports GalvaRo.Lines
Imports GalvaRo.Surfaces
Imports RMFreeCore.Geometry.Triangulation
Imports RMFreeCore.Localization
Imports GarmeRen
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>Generates contour lines from a mesh or a georeferenced raster in a background execution.</summary>
Public Class TriangleContoursDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Project that supplies the sources and receives the generated segments.
    ''' </summary>
    Private ReadOnly _project As ProyectoGeom
    ''' <summary>
    ''' Called with the index returned by AddResult or AddSegments once a result has been added.
    ''' </summary>
    Private ReadOnly _refresh As Action(Of Integer)
    ''' <summary>
    ''' Store for the "Model" contour color, read on each source change and written when the user
    ''' picks a color.
    ''' </summary>
    Private ReadOnly _colors As ModelColorPreferences
    Private ReadOnly _source As New ComboBox With {.DisplayMemberPath = "Name"}
    Private ReadOnly _plane As New ComboBox()
    Private ReadOnly _browseRaster As New Button With {.Margin = New Thickness(0, 0, 0, 8), .Padding = New Thickness(6)}
    Private ReadOnly _band As New TextBox With {.Text = "1", .Margin = New Thickness(0, 4, 0, 10)}
    Private ReadOnly _bandLabel As New TextBlock()
    Private ReadOnly _originCaption As New TextBlock()
    Private ReadOnly _hint As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 8)}
    Private ReadOnly _interval As New TextBox With {.Text = "1"}
    Private ReadOnly _origin As New TextBox()
    Private ReadOnly _swatch As New Border With {
        .Width = 22,
        .Height = 22,
        .BorderBrush = Brushes.Black,
        .BorderThickness = New Thickness(1)
    }
    Private ReadOnly _color As New Button With {
        .Width = 36,
        .Height = 34,
        .HorizontalAlignment = HorizontalAlignment.Left,
        .Margin = New Thickness(0, 4, 0, 10)
    }
    ''' <summary>
    ''' Contour color as ARGB, changed only through SetContourColor so the swatch matches it; each
    ''' run copies it when it starts.
    ''' </summary>
    Private _colorArgb As Integer
    Private ReadOnly _bounds As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 12)}
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 8)}
    Private ReadOnly _progress As New ProgressBar With {.Height = 18, .Minimum = 0, .Maximum = 100}
    Private ReadOnly _start As New Button With {.MinWidth = 120, .Padding = New Thickness(8), .Margin = New Thickness(4)}
    Private ReadOnly _close As New Button With {.MinWidth = 90, .Padding = New Thickness(8), .Margin = New Thickness(4)}
    ''' <summary>
    ''' Not Nothing exactly while a generation runs; Start, ChooseColor, the Closing handler and the
    ''' progress callbacks all test it.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Set when the window is closed during a run; both generation paths close the window from
    ''' their Finally block once the run ends.
    ''' </summary>
    Private _closeRequested As Boolean

    ''' <summary>
    ''' Looks up text in the "TriangleContours" section; RT does the same for "RasterContours".
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("TriangleContours", key, args)
    End Function

    ''' <summary>Initializes the dialog with the available surfaces and rasters.</summary>
    Public Sub New(project As ProyectoGeom, refresh As Action(Of Integer), Optional colors As ModelColorPreferences = Nothing)
        _project = project
        _refresh = refresh
        ' Falls back to the shared ModelColors preferences when the caller passes none.
        _colors = If(colors, ModelColors)
        Title = T("Title")
        Width = 540
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        ' Keeps the dialog inside the work area; the ScrollViewer built below scrolls content that
        ' no longer fits.
        MaxHeight = SystemParameters.WorkArea.Height - 40
        ' Resource lookups start at the window, so the resource references below resolve to these
        ' local brushes first.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")

        Dim layout As New StackPanel With {.Margin = New Thickness(18)}
        ' CType makes the array element type Control, so the ComboBoxes and TextBoxes can share
        ' one styling loop.
        For Each field In {CType(_source, Control), _plane, _interval, _origin}
            field.Foreground = Brushes.Black
            field.Background = Brushes.White
            field.Margin = New Thickness(0, 4, 0, 10)
            field.Padding = New Thickness(5)
        Next
        AddField(layout, "Source", _source)
        _browseRaster.Content = RT("Browse")
        layout.Children.Add(_browseRaster)
        _bandLabel.Text = RT("Band")
        layout.Children.Add(_bandLabel)
        layout.Children.Add(_band)
        AddHandler _browseRaster.Click, AddressOf BrowseRaster
        _plane.Items.Add(T("XY"))
        _plane.Items.Add(T("XZ"))
        _plane.Items.Add(T("YZ"))
        ' Item order XY, XZ, YZ is cast to ContourPlane and used to index the axis and label
        ' arrays, so it must match that enum's order.
        _plane.SelectedIndex = 0
        AddField(layout, "Plane", _plane)
        layout.Children.Add(_bounds)
        AddField(layout, "Interval", _interval)
        _originCaption.Text = T("Origin")
        layout.Children.Add(_originCaption)
        layout.Children.Add(_origin)
        _color.Content = _swatch
        _color.ToolTip = T("ChooseColor")
        AddField(layout, "Color", _color)
        AddHandler _color.Click, AddressOf ChooseColor
        _hint.Text = T("Hint")
        _hint.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        layout.Children.Add(_hint)
        _bounds.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        _status.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        layout.Children.Add(_status)
        layout.Children.Add(_progress)

        Dim buttons As New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right
        }
        _start.Content = T("Start")
        _close.Content = T("Close")
        buttons.Children.Add(_start)
        buttons.Children.Add(_close)
        layout.Children.Add(buttons)
        Dim scroll As New ScrollViewer With {.Content = layout, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Content = scroll

        AddHandler _source.SelectionChanged, AddressOf SourceChanged
        AddHandler _plane.SelectionChanged, AddressOf PlaneChanged
        ' Surface groups come first, then raster images, so the ordering below appends after them.
        Dim choices = TriangleContourOperations.Sources(project).Select(Function(reference As EntityRef) New Choice With {
            .Reference = reference,
            .Name = project.GetGroup(reference.Tipo, reference.GroupIndex).Name
        }).ToList()
        ' Only rasters of groups that are not deleted, visible and active, whose image is visible
        ' and passes IsTiff, are offered; each refers to its group as TipoEntidad.Imagen.
        For groupIndex = 0 To project.Rasters.Groups.Count - 1
            Dim group = project.Rasters.Groups(groupIndex)
            If group.Deleted OrElse Not group.Visible OrElse Not group.Active Then Continue For
            For Each rasterImage In project.Rasters.GetRastersOfGroup(groupIndex).Where(Function(r) r.Visible AndAlso RasterContourOperations.IsTiff(r.FilePath))
                choices.Add(New Choice With {
                    .Name = $"{group.Name} — {Path.GetFileName(rasterImage.FilePath)}",
                    .FilePath = rasterImage.FilePath,
                    .Image = rasterImage,
                    .Reference = New EntityRef With {.Tipo = TipoEntidad.Imagen, .GroupIndex = groupIndex}
                })
            Next
        Next
        _source.ItemsSource = choices
        ' Preselects the first choice whose reference is among the selected entities, or else the
        ' first choice; with an empty list nothing is selected.
        _source.SelectedItem = If(choices.FirstOrDefault(Function(c) project.SelectedEntities.Contains(c.Reference)),
            choices.FirstOrDefault())
        ' SetBusy(False) below keeps Start disabled here too, because no item is selected.
        If choices.Count = 0 Then
            _start.IsEnabled = False
            _status.Text = T("EmptySource")
        End If
        SetBusy(False)
        SetPrimaryAction(_start)
        AddHandler _start.Click, AddressOf GenerateContours
        AddHandler _close.Click, AddressOf CloseRequested
        ' During a run, closing is cancelled and becomes a cancellation request; the Finally block
        ' of the run closes the window later. Without a run the window closes normally.
        AddHandler Closing, Sub(sender As Object, e As ComponentModel.CancelEventArgs)
                                If _cancellation Is Nothing Then Exit Sub
                                _closeRequested = True
                                _cancellation.Cancel()
                                _status.Text = T("Canceling")
                                e.Cancel = True
                            End Sub
    End Sub

    ''' <summary>Adds a field with its translated caption.</summary>
    Private Shared Sub AddField(panel As StackPanel, key As String, element As Control)
        ' Caption text comes from the "TriangleContours" section under the same key.
        Dim label As New TextBlock With {.Text = T(key)}
        label.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        panel.Children.Add(label)
        panel.Children.Add(element)
    End Sub

    ''' <summary>
    ''' Refreshes the bounds text, hint, origin caption and default origin for the selected source
    ''' and plane; it returns early if either is missing.
    ''' </summary>
    Private Sub UpdateBounds()
        Dim selected = TryCast(_source.SelectedItem, Choice)
        If selected Is Nothing OrElse _plane.SelectedIndex < 0 Then Exit Sub
        ' Rasters always use plane XY with base "0". Resetting SelectedIndex may raise
        ' PlaneChanged, which re-enters this method and takes the same branch again.
        If selected.IsRaster Then
            _plane.SelectedIndex = 0
            _bounds.Text = RT("Coordinates")
            _hint.Text = RT("Hint")
            _originCaption.Text = RT("Base")
            _origin.Text = "0"
            Exit Sub
        End If
        _hint.Text = T("Hint")
        _originCaption.Text = T("Origin")
        ' The tuple holds the minimum corner, the maximum corner and a flag that a box exists;
        ' without the flag the group is reported as an empty source.
        Dim bounds = _project.GetGroupBoundingBox(TipoEntidad.Triangulo, selected.Reference.GroupIndex)
        If Not bounds.Item3 Then
            _bounds.Text = T("EmptySource")
            Exit Sub
        End If
        Dim plane = CType(_plane.SelectedIndex, ContourPlane)
        Dim minimum = TriangleContours.Coordinate(bounds.Item1, plane)
        Dim maximum = TriangleContours.Coordinate(bounds.Item2, plane)
        ' The axis shown follows the plane index: XY shows Z, XZ shows Y and YZ shows X.
        _bounds.Text = T("Bounds", (New String() {"Z", "Y", "X"})(_plane.SelectedIndex), minimum, maximum)
        ' The default origin is the floor of the minimum: 12.7 gives "12" and -3.2 gives "-4". It
        ' is written in the current culture, which ReadNumber accepts with either separator.
        _origin.Text = Math.Floor(minimum).ToString("F0", CultureInfo.CurrentCulture)
    End Sub

    ''' <summary>
    ''' Commas become dots before an invariant parse, so "2,5" reads as 2.5, while "1,000.5" turns
    ''' into "1.000.5" and fails. NaN and infinities are rejected.
    ''' </summary>
    Private Shared Function ReadNumber(text As String, ByRef value As Double) As Boolean
        Return Double.TryParse(text.Trim().Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, value) _
            AndAlso IsFinite(value)
    End Function

    ''' <summary>
    ''' System.Drawing.Color splits the ARGB integer into channels for the WPF brush.
    ''' </summary>
    Private Sub SetContourColor(argb As Integer)
        _colorArgb = argb
        Dim drawingColor = System.Drawing.Color.FromArgb(argb)
        _swatch.Background = New SolidColorBrush(Media.Color.FromArgb(drawingColor.A, drawingColor.R, drawingColor.G, drawingColor.B))
    End Sub

    ''' <summary>
    ''' Ignored during a run. A WinForms dialog is owned by this WPF window through a NativeWindow
    ''' wrapping its handle, and the handle is released in Finally. The choice is saved as "Model",
    ''' so later source changes reuse it.
    ''' </summary>
    Private Sub ChooseColor(sender As Object, e As RoutedEventArgs)
        If _cancellation IsNot Nothing Then Exit Sub
        Using dialog As New RMFreeForms.GeometryColorDialog(GeometryColorPicker.IsDark(Me)) With {
            .Color = System.Drawing.Color.FromArgb(_colorArgb)
        }
            Dim ownerWindow As New System.Windows.Forms.NativeWindow()
            ownerWindow.AssignHandle(New Interop.WindowInteropHelper(Me).Handle)
            Try
                If dialog.ShowDialog(ownerWindow) = System.Windows.Forms.DialogResult.OK Then
                    _colors.Save("Model", dialog.Color.ToArgb())
                    SetContourColor(dialog.Color.ToArgb())
                End If
            Finally
                ownerWindow.ReleaseHandle()
            End Try
        End Using
    End Sub

    Private Sub SetBusy(busy As Boolean)
        ' While busy, hasSource is False, so every field except Close is disabled.
        Dim hasSource = Not busy AndAlso _source.SelectedItem IsNot Nothing
        ' Nullable result: Nothing when no choice is selected.
        Dim raster = TryCast(_source.SelectedItem, Choice)?.IsRaster
        _source.IsEnabled = Not busy
        ' Rasters always contour on XY, so the plane stays disabled for them; with no selection
        ' False AndAlso Nothing yields False, so Value is defined.
        _plane.IsEnabled = (hasSource AndAlso Not raster).Value
        _interval.IsEnabled = hasSource
        _origin.IsEnabled = hasSource
        ' The band field is shown only for raster sources.
        _bandLabel.Visibility = If(raster.GetValueOrDefault(), Visibility.Visible, Visibility.Collapsed)
        _band.Visibility = _bandLabel.Visibility
        _band.IsEnabled = hasSource
        _browseRaster.IsEnabled = Not busy
        _color.IsEnabled = hasSource
        _start.IsEnabled = hasSource
        ' During a run the Close button reads Cancel; its click calls Close, which the Closing
        ' handler turns into a cancellation.
        _close.Content = T(If(busy, "Cancel", "Close"))
        ' The bar stays indeterminate until the first progress report arrives.
        _progress.IsIndeterminate = busy
    End Sub

    Private Shared Function RT(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("RasterContours", key, args)
    End Function

    ''' <summary>
    ''' A browsed file becomes a choice with only a name and path, so it counts as a raster but has
    ''' no Image, group or project transform.
    ''' </summary>
    Private Sub BrowseRaster()
        Dim dialog As New OpenFileDialog With {.Filter = RT("Filter"), .Title = RT("Browse")}
        ' ShowDialog returns a nullable Boolean; a cancelled or unanswered dialog exits here.
        If Not dialog.ShowDialog(Me) Then Exit Sub
        Dim choices = CType(_source.ItemsSource, List(Of Choice))
        Dim added As New Choice With {.Name = Path.GetFileName(dialog.FileName), .FilePath = dialog.FileName}
        ' The List raises no change notification, so ItemsSource is cleared and reassigned to make
        ' the ComboBox show the new item.
        _source.ItemsSource = Nothing
        choices.Add(added)
        _source.ItemsSource = choices
        _source.SelectedItem = added
    End Sub

    ''' <summary>
    ''' One source entry: surface choices set only Reference, while raster choices set FilePath, and
    ''' project rasters also set Image and a group Reference.
    ''' </summary>
    Public Class Choice
        Public Property Name As String
        Public Property Reference As EntityRef
        Public Property FilePath As String
        Public Property Image As RasterImageEntity
        Public ReadOnly Property IsRaster As Boolean
            Get
                Return Not String.IsNullOrEmpty(FilePath)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The stored "Model" color wins; otherwise rasters default to SaddleBrown and surfaces to
    ''' their group color. SetBusy then refreshes the enabled fields for the new source kind.
    ''' </summary>
    Private Sub SourceChanged()
        UpdateBounds()
        Dim selected = TryCast(_source.SelectedItem, Choice)
        If selected IsNot Nothing Then SetContourColor(_colors.Read("Model",
                If(selected.IsRaster, System.Drawing.Color.SaddleBrown.ToArgb(), _project.GetGroup(selected.Reference.Tipo, selected.Reference.GroupIndex).ColorArgb)))
        SetBusy(False)
    End Sub

    Private Sub PlaneChanged()
        UpdateBounds()
    End Sub

    Private Sub CloseRequested()
        Close()
    End Sub

    ''' <summary>Generates the contour in a background execution and handles domain errors from the dialog thread.</summary>
    Private Async Sub GenerateContours(sender As Object, e As RoutedEventArgs)
        ' Blocks a second run while one is active.
        If _cancellation IsNot Nothing Then Exit Sub
        Dim selected = TryCast(_source.SelectedItem, Choice)
        ' Raster choices use their own path, with their own validation and error keys.
        If selected IsNot Nothing AndAlso selected.IsRaster Then
            Await GenerateRasterAsync(selected)
            Exit Sub
        End If
        ' A surface needs available envelope data and a visible group.
        If selected Is Nothing OrElse Not SurfaceEnvelopeOperations.Available(_project, selected.Reference) _
            OrElse Not _project.GetGroup(selected.Reference.Tipo, selected.Reference.GroupIndex).Visible Then
            _status.Text = T("EmptySource")
            Exit Sub
        End If
        Dim interval As Double
        Dim origin As Double
        ' The interval must be positive; the origin may be any finite number.
        If Not ReadNumber(_interval.Text, interval) OrElse interval <= 0 OrElse Not ReadNumber(_origin.Text, origin) Then
            _status.Text = T("InvalidParameters")
            Exit Sub
        End If
        Dim plane = CType(_plane.SelectedIndex, ContourPlane)
        ' Plane and color are copied so later UI changes do not affect the running job.
        Dim colorArgb = _colorArgb
        Dim cancellation As New CancellationTokenSource()
        Dim faces As Func(Of ProjectionFace())
        Try
            ' Capture runs on the UI thread and returns a function that produces the faces inside
            ' the task. If it fails, the new token source is disposed and the dialog stays idle,
            ' because _cancellation is still Nothing.
            faces = SurfaceEnvelopeOperations.Capture(_project, selected.Reference, True, Nothing, cancellation.Token, Nothing)
        Catch ex As Exception
            cancellation.Dispose()
            _status.Text = T("Failed", ex.Message)
            Exit Sub
        End Try
        _cancellation = cancellation
        _progress.Value = 0
        SetBusy(True)
        _status.Text = T("Generating")
        ' Progress created on the UI thread reports back to it; the identity check drops late
        ' reports after the run ends. Processed 50 of Total 200 gives 25, and Max(1, …) prevents
        ' division by zero when Total is 0.
        Dim progress As New Progress(Of ContourProgress)(
            Sub(update As ContourProgress)
                If _cancellation Is cancellation Then
                    _progress.IsIndeterminate = False
                    _progress.Value = 100.0 * update.Processed / Math.Max(1, update.Total)
                End If
            End Sub)
        Try
            ' With the token passed to Task.Run too, a cancellation before the task starts also
            ' ends as OperationCanceledException.
            Dim result = Await Task.Run(Function() TriangleContours.Generate(faces.Invoke(), plane, interval, origin, cancellation.Token, progress), cancellation.Token)
            ' A cancellation that arrives after generation finished still prevents the result from
            ' being added.
            cancellation.Token.ThrowIfCancellationRequested()
            ' Exiting here still runs the Finally block, which resets the dialog.
            If result.Segments.Count = 0 Then
                _status.Text = T("EmptyResult")
                Exit Sub
            End If
            Dim index = TriangleContourOperations.AddResult(_project, result, selected.Reference,
                T("ResultName", selected.Name, (New String() {"XY", "XZ", "YZ"})(CInt(plane))), T("Title"), colorArgb)
            _refresh.Invoke(index)
            _progress.IsIndeterminate = False
            _progress.Value = 100
            _status.Text = T("Finished", result.LevelCount, result.Segments.Count)
        Catch ex As OperationCanceledException
            _status.Text = T("Canceled")
        Catch ex As ArgumentException
            ' Messages equal to a known key are shown as localized text; any other message is
            ' wrapped in "Failed".
            Dim knownKeys = {"EmptySource", "EmptyResult", "InvalidParameters", "TooManyLevels"}
            _status.Text = If(knownKeys.Contains(ex.Message), T(ex.Message), T("Failed", ex.Message))
        Catch ex As Exception
            _status.Text = T("Failed", ex.Message)
        Finally
            ' Clearing _cancellation first stops progress updates and lets the Close call below
            ' pass the Closing handler.
            _cancellation = Nothing
            cancellation.Dispose()
            SetBusy(False)
            If _closeRequested Then Close()
        End Try
    End Sub

    ''' <summary>Generates contours from an elevation raster and checks that the raster did not change meanwhile.</summary>
    Private Async Function GenerateRasterAsync(selection As Choice) As Task
        ' Same validation as surfaces, plus a band number of 1 or more.
        Dim interval As Double
        Dim origin As Double
        Dim band As Integer
        If Not ReadNumber(_interval.Text, interval) OrElse interval <= 0 OrElse Not ReadNumber(_origin.Text, origin) _
            OrElse Not Integer.TryParse(_band.Text, band) OrElse band < 1 Then
            _status.Text = RT("InvalidParameters")
            Return
        End If
        ' Timestamp and length are kept so a file changed during generation can be detected
        ' afterwards.
        Dim rasterFile As New FileInfo(selection.FilePath)
        If Not rasterFile.Exists Then
            _status.Text = RT("InvalidRaster")
            Return
        End If
        Dim lastWrite = rasterFile.LastWriteTimeUtc
        Dim length = rasterFile.Length
        Dim colorArgb = _colorArgb
        ' Browsed files have no project image, so they get no project transform and no group.
        Dim geoTransform = If(selection.Image Is Nothing, Nothing, RasterContourOperations.Transform(selection.Image))
        ' The group object is kept so its identity can be compared after generation.
        Dim group As IEntityGroup = If(selection.Image Is Nothing, Nothing, _project.GetGroup(TipoEntidad.Imagen, selection.Reference.GroupIndex))
        Dim cancellation As New CancellationTokenSource()
        ' The busy state starts here, with no step between that could fail outside the Try below.
        _cancellation = cancellation
        SetBusy(True)
        _status.Text = T("Generating")
        Dim progress As New Progress(Of Double)(
            Sub(fraction As Double)
                If _cancellation Is cancellation Then
                    _progress.IsIndeterminate = False
                    _progress.Value = fraction * 100
                End If
            End Sub)
        Try
            Dim result = Await Task.Run(Function() RasterContourOperations.Generate(selection.FilePath, band, interval, origin, cancellation.Token, progress, geoTransform), cancellation.Token)
            cancellation.Token.ThrowIfCancellationRequested()
            ' FileInfo caches its metadata, so Refresh is needed before comparing.
            rasterFile.Refresh()
            ' The result is discarded if the project was disposed or the file vanished or changed
            ' in time or size.
            If _project.IsDisposed OrElse Not rasterFile.Exists OrElse rasterFile.LastWriteTimeUtc <> lastWrite OrElse rasterFile.Length <> length Then
                Throw New ArgumentException("RasterChanged")
            End If
            If selection.Image IsNot Nothing Then
                ' For project rasters, the group at the same index must be the same object and
                ' still usable, the image must still be visible and in it, and its transform must
                ' be unchanged.
                If group IsNot _project.GetGroup(TipoEntidad.Imagen, selection.Reference.GroupIndex) OrElse group.Deleted _
                    OrElse Not group.Visible OrElse Not group.Active OrElse Not selection.Image.Visible _
                    OrElse Not _project.Rasters.GetRastersOfGroup(selection.Reference.GroupIndex).Contains(selection.Image) _
                    OrElse Not geoTransform.SequenceEqual(RasterContourOperations.Transform(selection.Image)) Then
                    Throw New ArgumentException("RasterChanged")
                End If
            End If
            If result.Segments.Count = 0 Then
                _status.Text = T("EmptyResult")
                Return
            End If
            ' Raster contours are always labeled XY and added as plain segments.
            Dim index = TriangleContourOperations.AddSegments(_project, result.Segments, T("ResultName", selection.Name, "XY"), T("Title"), colorArgb)
            _refresh.Invoke(index)
            _progress.IsIndeterminate = False
            _progress.Value = 100
            _status.Text = T("Finished", result.LevelCount, result.Segments.Count)
        Catch ex As OperationCanceledException
            _status.Text = T("Canceled")
        Catch ex As ArgumentException
            ' Raster keys are localized through RT; EmptyResult is handled before adding, above.
            Dim knownKeys = {"NotElevationRaster", "NoGeoreference", "InvalidRaster", "RasterChanged"}
            _status.Text = If(knownKeys.Contains(ex.Message), RT(ex.Message), T("Failed", ex.Message))
        Catch ex As Exception
            _status.Text = T("Failed", ex.Message)
        Finally
            ' The same cleanup order as the surface path, so a close requested during the run
            ' takes effect here.
            _cancellation = Nothing
            cancellation.Dispose()
            SetBusy(False)
            If _closeRequested Then Close()
        End Try
    End Function
End Class
