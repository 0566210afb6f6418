' Builds a roof-and-base model from borehole intervals of one category in a WPF parameter window.
' The user picks boreholes and a field, ReloadSource captures a RoofBaseSource, and
' RefreshIntervals lists that source's intervals as check boxes. In the 3D preview the user can
' toggle intervals and draw guides between pairs from different holes. RunAsync checks the inputs
' on the UI thread, runs RoofBaseModel.Generate on a worker while a CancellationTokenSource sits
' in _cancellation, and can add the result to the project. The _updating flag silences the chained
' selection and text handlers while code edits controls, and a non-null _cancellation blocks edits
' and reloads during a run; the last successful inputs are saved as hash identities and reapplied
' by RestoreLastCalculation.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Shapes
Imports MelviLor
Imports GalvaRo.Blocks
Imports GalvaRo.Lines
Imports GalvaRo.Surfaces
Imports RMFreeCore
Imports GarmeRen

Public Class RoofBaseModelDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' One entry of the upper-limit combo box. The first entry has no Reference and means no upper
    ''' limit; the others carry the surface reference and the group object seen when the list was
    ''' built.
    ''' </summary>
    Private Class UpperChoice
        Public Property Name As String
        Public Property Reference As EntityRef?
        Public Property Group As IEntityGroup
    End Class

    ''' <summary>
    ''' Turns any value into a text key: it serializes the value to JSON, takes the UTF-8 bytes and
    ''' passes them through Sha256HashData and ToHexString. Equal property values give equal keys,
    ''' so a key can match items across sessions by content rather than by runtime id.
    ''' </summary>
    Private Shared Function Identity(value As Object) As String
        Return ToHexString(
            Sha256HashData(Encoding.UTF8.GetBytes(JsonSerializer.Serialize(value))))
    End Function

    ''' <summary>
    ''' Keys a hole by its group name, Id, Nombre and collar coordinates. Two holes with all of
    ''' these equal get the same key, and RestoreLastCalculation skips such keys as ambiguous.
    ''' </summary>
    Private Function HoleIdentity(hole As Sondeo) As String
        Return Identity(New With {.Group = _project.Sondeos.Groups(hole.GroupIndex).Name, hole.Id,
            hole.Nombre, hole.X0, hole.Y0, hole.Z0})
    End Function

    ''' <summary>
    ''' Keys an interval by its hole's key, category, depths and every trace point, so a remembered
    ''' interval matches only while its geometry is unchanged. It returns an empty string when the
    ''' interval cannot be keyed, and every caller skips empty keys.
    ''' </summary>
    Private Function IntervalIdentity(interval As RoofBaseInterval) As String
        Dim index As Integer
        ' HoleKey is read as a plain non-negative integer; NumberStyles.None rejects signs, spaces
        ' and separators. The number is used as a position in SelectedHoles(), the same array
        ' ReloadSource passes to Capture. For example, "2" with three selected holes picks the
        ' third hole, while "3" or "x" yields an empty key.
        If Not Integer.TryParse(interval.HoleKey, NumberStyles.None,
                CultureInfo.InvariantCulture, index) Then Return ""
        Dim holes = SelectedHoles()
        If index < 0 OrElse index >= holes.Length Then Return ""
        Return Identity(New With {.Hole = HoleIdentity(holes(index)), interval.Category,
            interval.FromDepth, interval.ToDepth,
            .Trace = interval.Trace.Select(Function(p) New With {p.X, p.Y, p.Z}).ToArray})
    End Function

    ''' <summary>
    ''' Reapplies the remembered settings in a fixed order. Hole checks and the field come first,
    ''' then ReloadSource builds the category list, then the category (which rebuilds the rows and
    ''' resets the name). After that come the numbers, name, interval checks, guides, upper limit
    ''' and colour. Each item is matched through identities, and anything that does not match
    ''' exactly one current item keeps its default.
    ''' </summary>
    Private Sub RestoreLastCalculation()
        Dim settings = _calculationPreferences.Read()
        ' With nothing stored, the dialog still needs its first capture.
        If settings Is Nothing Then
            ReloadSource()
            Return
        End If

        ' Blocks ReloadSource and Changed while the hole boxes and the field combo are set, so the
        ' source is captured once afterwards rather than once per change.
        _updating = True
        ' Groups the hole check boxes by identity. Only keys held by exactly one box are matched,
        ' so duplicated holes are never checked from memory.
        Dim holeGroups = _holes.Children.OfType(Of CheckBox).ToLookup(
            Function(box) HoleIdentity(CType(box.Tag, Sondeo)))
        Dim checkedHoles = holeGroups.Where(
            Function(group) group.Count = 1 AndAlso settings.Holes.Contains(group.Key)).
            Select(Function(group) group.Single).ToHashSet
        ' If no remembered hole is found, the current checks are kept instead of clearing every
        ' box and capturing an empty source.
        If checkedHoles.Count > 0 Then
            For Each hole In _holes.Children.OfType(Of CheckBox)()
                hole.IsChecked = checkedHoles.Contains(hole)
            Next
        End If
        ' Any stored field other than "@zones" falls back to the lithology entry at index 0.
        _field.SelectedIndex = If(settings.Field = "@zones", 1, 0)
        _updating = False
        ReloadSource()

        ' The category is compared ignoring case. Setting it runs RefreshIntervals, because
        ' _updating is False at this point; that rebuilds the rows and the default name before
        ' they are overwritten below.
        Dim category As String = _category.Items.Cast(Of String)() _
            .FirstOrDefault(Function(item) String.Equals(item, settings.Category, StringComparison.OrdinalIgnoreCase))
        If category IsNot Nothing Then _category.SelectedItem = category
        ' From here on, text and check changes must not each call Changed; a single Changed runs
        ' at the end.
        _updating = True
        ' Round-trip "R" formatting in the current culture lets the later current-culture parsing
        ' of these boxes recover the exact stored value.
        _step.Text = settings.StepSize.ToString("R", CultureInfo.CurrentCulture)
        _range.Text = settings.Extension.ToString("R", CultureInfo.CurrentCulture)
        _mode.SelectedIndex = settings.OutputMode
        _allowEnds.IsChecked = settings.AllowEnds
        _showMesh.IsChecked = settings.ShowMesh
        If category IsNot Nothing AndAlso _source IsNot Nothing Then
            ' The name is restored only after the category rows exist, because RefreshIntervals
            ' overwrites it with the default name.
            If Not String.IsNullOrWhiteSpace(settings.Name) Then _name.Text = settings.Name
            ' Only intervals with a row are considered, meaning those of the selected category.
            ' Intervals with an empty key, or with a key shared by several intervals, are skipped.
            Dim intervalGroups = _source.Intervals.Where(Function(i) _rows.ContainsKey(i.Id)) _
                .ToLookup(AddressOf IntervalIdentity)
            Dim idByIdentity As New Dictionary(Of String, Integer)
            For Each group In intervalGroups.
                Where(Function(g) g.Key.Length > 0 AndAlso g.Count = 1)
                Dim interval = group.Single
                Dim remembered As Boolean
                ' Setting IsChecked directly raises no Click, so ChooseInterval's one-per-hole
                ' rule is not applied here. idByIdentity only holds intervals found in memory,
                ' which limits the guides that can be rebuilt.
                If settings.Intervals.TryGetValue(group.Key, remembered) Then
                    _rows(interval.Id).IsChecked = remembered
                    idByIdentity(group.Key) = interval.Id
                End If
            Next
            ' A guide is rebuilt only when both remembered ends map to distinct intervals that are
            ' checked after the restore. For example, a guide between keys k1 and k2 is dropped if
            ' k2 was saved unchecked.
            Dim selectedIds = SelectedIntervals().Select(Function(i) i.Id).ToHashSet
            _guides.Clear()
            For Each guide In settings.Guides.
                Where(Function(g) g IsNot Nothing AndAlso g.First IsNot Nothing AndAlso
                    g.Second IsNot Nothing)
                Dim first As Integer
                Dim second As Integer
                If idByIdentity.TryGetValue(guide.First, first) AndAlso
                        idByIdentity.TryGetValue(guide.Second, second) AndAlso first <> second AndAlso
                        selectedIds.Contains(first) AndAlso selectedIds.Contains(second) Then
                    _guides.Add(New RoofBaseGuide(first, second))
                End If
            Next
        End If
        ' The upper limit is matched by surface type number and group name. It is applied only
        ' when exactly one current choice matches; otherwise the no-limit choice set by
        ' RefreshUpper stays.
        Dim availableUppers = _upper.Items.Cast(Of UpperChoice).Where(
            Function(c) c.Reference.HasValue AndAlso CInt(c.Reference.Value.Tipo) = settings.UpperType AndAlso
                    c.Name = settings.UpperName).ToArray
        If availableUppers.Length = 1 Then _upper.SelectedItem = availableUppers(0)
        ' Applying a stored colour can raise I/O or access errors from the colour button. Those
        ' are ignored, and _color is read back from the button either way so the two agree.
        Try
            _modelColor.SelectedColorArgb = settings.Color
        Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse
                TypeOf ex Is UnauthorizedAccessException
        End Try
        _color = _modelColor.SelectedColorArgb

        ' Changed writes a Pending status, which the RestoredCalculation message then replaces
        ' with the counts of restored holes, intervals and guides.
        _updating = False
        RefreshGuides()
        Changed()
        FitScene()
        Localize(_status, TextBlock.TextProperty, "RoofBaseModel",
            "RestoredCalculation", SelectedHoles().Length,
            SelectedIntervals().Length, _guides.Count)
    End Sub

    ''' <summary>
    ''' Stores the current inputs as identities and returns text to append to the status. The text
    ''' is empty on success, or a newline plus the localized failure text when the preferences
    ''' cannot be written. Step and range are read with Double.Parse, and RunAsync calls this only
    ''' after its TryParse of the same boxes succeeded.
    ''' </summary>
    Private Function SaveLastCalculation() As String
        Dim settings As New RoofBaseCalculationMemory With {
            .Field = CStr(CType(_field.SelectedItem, ComboBoxItem).Tag),
            .Category = CStr(_category.SelectedItem),
            .Name = _name.Text.Trim,
            .StepSize = Double.Parse(_step.Text, CultureInfo.CurrentCulture),
            .Extension = Double.Parse(_range.Text, CultureInfo.CurrentCulture),
            .OutputMode = _mode.SelectedIndex,
            .Color = _color,
            .AllowEnds = CBool(_allowEnds.IsChecked),
            .ShowMesh = CBool(_showMesh.IsChecked),
            .Holes = SelectedHoles().Select(AddressOf HoleIdentity).ToList
        }
        Dim identities As New Dictionary(Of Integer, String)
        ' When two intervals share a key, only the first is recorded. The later one gets no entry
        ' in identities, so guides touching it are not saved.
        For Each interval In _source.Intervals.Where(
                Function(i) _rows.ContainsKey(i.Id))
            Dim intervalKey = IntervalIdentity(interval)
            If intervalKey.Length = 0 OrElse settings.Intervals.ContainsKey(intervalKey) Then Continue For
            settings.Intervals(intervalKey) = CBool(_rows(interval.Id).IsChecked)
            identities(interval.Id) = intervalKey
        Next
        ' Guides are stored by the keys of their two ends, so a guide with an unkeyed end is left
        ' out.
        For Each guide In _guides.
            Where(Function(g) identities.ContainsKey(g.First) AndAlso identities.ContainsKey(g.Second))
            settings.Guides.Add(New RoofBaseRememberedGuide With {
                .First = identities(guide.First),
                .Second = identities(guide.Second)
            })
        Next
        Dim upper As UpperChoice = TryCast(_upper.SelectedItem, UpperChoice)
        ' Reference is a nullable value, so the upper name and type are written only for a real
        ' surface, never for the no-limit entry.
        If upper?.Reference IsNot Nothing Then
            settings.UpperName = upper.Name
            settings.UpperType = CInt(upper.Reference.Value.Tipo)
        End If
        Try
            _calculationPreferences.Save(settings)
            Return ""
        Catch ex As Exception When TypeOf ex Is System.IO.IOException OrElse
                TypeOf ex Is UnauthorizedAccessException
            Return Environment.NewLine & T("MemorySaveFailed")
        End Try
    End Function
    ''' <summary>
    ''' Backs RestoreLastCalculation and SaveLastCalculation and is built from the optional path
    ''' given to the constructor.
    ''' </summary>
    Private ReadOnly _calculationPreferences As RoofBaseCalculationPreferences
    Private ReadOnly _viewport As New Viewport3D
    Private ReadOnly _overlay As New Canvas With {.IsHitTestVisible = False}
    ''' <summary>
    ''' Scene points pass through Normalize, so the geometry sits near the origin and the fixed near
    ''' and far planes only have to span that small region around the camera.
    ''' </summary>
    Private ReadOnly _camera As New OrthographicCamera With
        {.NearPlaneDistance = 0.001, .FarPlaneDistance = 10000.0}
    Private ReadOnly _sceneToolbar As New StackPanel
    Private ReadOnly _action As New ComboBox With
        {.MinWidth = 150, .Margin = New Thickness(3), .Foreground = Brushes.Black, .Background = Brushes.White}
    Private ReadOnly _guideList As New ListBox With
        {.MaxHeight = 90, .Margin = New Thickness(3), .Foreground = Brushes.Black, .Background = Brushes.White}
    Private ReadOnly _showMesh As New CheckBox With {.IsChecked = True, .Margin = New Thickness(6), .VerticalAlignment = VerticalAlignment.Center}
    ''' <summary>
    ''' _center and _scale map project coordinates into preview space in Normalize; FitScene sets
    ''' both from the interval traces.
    ''' </summary>
    Private _center As GarmeRen.Point3D
    Private _scale As Double = 1.0
    ''' <summary>
    ''' Orbit angles and camera distance in preview units. FitScene resets the distance and target
    ''' but keeps the angles.
    ''' </summary>
    Private _yaw As Double = -0.8
    Private _pitch As Double = 0.55
    Private _distance As Double = 3.5
    Private _cameraTarget As New Media3D.Point3D(0, 0, 0)
    Private ReadOnly _headlight As New DirectionalLight(Colors.White,
        New Media3D.Vector3D(-1, 1, -2))
    ''' <summary>
    ''' _dragStart is set while an orbit drag is active. _yawStart and _pitchStart keep the angles
    ''' from the moment the drag began.
    ''' </summary>
    Private _dragStart As Point?
    Private _yawStart As Double
    Private _pitchStart As Double
    ''' <summary>
    ''' _pending is the interval id picked first while drawing a guide, and _hover is the interval
    ''' whose endpoint lies under the mouse. Both hold ids of rows in _rows.
    ''' </summary>
    Private _pending As Integer?
    Private _hover As Integer?

    ''' <summary>
    ''' Builds the preview column. It holds a toolbar (action combo, mesh toggle, guide buttons,
    ''' guide list) and a 3D viewport with a 2D canvas on top for traces and markers. It also wires
    ''' the mouse and key handlers that orbit, zoom, pick intervals and edit guides.
    ''' </summary>
    Private Function CreateScene() As FrameworkElement
        Dim layout As New DockPanel
        Dim toolbar As New WrapPanel
        ' The order of these three entries defines the action indices used below and in
        ' PickInterval: 0 picks intervals, 1 draws guides, 2 navigates.
        For Each key In {"PickInterval", "DrawGuides", "Navigate"}
            _action.Items.Add(LocalizedChoice("RoofBaseModel", key))
        Next
        _action.SelectedIndex = 0
        toolbar.Children.Add(_action)
        Localize(_showMesh, ContentControl.ContentProperty, "RoofBaseModel", "ShowMesh")
        _showMesh.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        toolbar.Children.Add(_showMesh)
        Dim fit = Localized(New Button With {.Content = T("Fit"), .Padding = New Thickness(6), .Margin = New Thickness(3)},
            ContentControl.ContentProperty, "RoofBaseModel", "Fit")
        Dim deleteGuide = Localized(New Button With {.Content = T("DeleteGuide"), .Padding = New Thickness(6), .Margin = New Thickness(3)},
            ContentControl.ContentProperty, "RoofBaseModel", "DeleteGuide")
        Dim clearGuides = Localized(New Button With {.Content = T("ClearGuides"), .Padding = New Thickness(6), .Margin = New Thickness(3)},
            ContentControl.ContentProperty, "RoofBaseModel", "ClearGuides")
        toolbar.Children.Add(fit)
        toolbar.Children.Add(deleteGuide)
        toolbar.Children.Add(clearGuides)
        _sceneToolbar.Children.Add(toolbar)
        _sceneToolbar.Children.Add(_guideList)
        Dim toolbarScroll = WorkspaceScroll(_sceneToolbar)
        toolbarScroll.MaxHeight = 160
        DockPanel.SetDock(toolbarScroll, Dock.Top)
        layout.Children.Add(toolbarScroll)
        Dim hint = Localized(New TextBlock With {.Text = T("GraphicHint"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(5)},
            TextBlock.TextProperty, "RoofBaseModel", "GraphicHint")
        hint.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        Dim hintScroll = WorkspaceScroll(hint)
        hintScroll.MaxHeight = 80
        DockPanel.SetDock(hintScroll, Dock.Bottom)
        layout.Children.Add(hintScroll)
        Dim stack As New Grid
        stack.Children.Add(_viewport)
        ' The overlay is added after the viewport so it draws on top. It ignores hit testing, so
        ' mouse events reach the host border.
        stack.Children.Add(_overlay)
        _viewport.Camera = _camera
        Dim host As New Border With {
            .Background = New SolidColorBrush(Color.FromRgb(31, 38, 48)),
            .Child = stack,
            .ClipToBounds = True
        }
        BindModelPreview(host, AddressOf DrawScene)
        layout.Children.Add(host)
        AddHandler fit.Click, Sub() FitScene()
        ' RefreshGuides builds the list rows from _guides in order, so the selected list index is
        ' also the index in _guides.
        AddHandler deleteGuide.Click, Sub()
                                          If _guideList.SelectedIndex >= 0 Then
                                              _guides.RemoveAt(_guideList.SelectedIndex)
                                              _pending = Nothing
                                              RefreshGuides()
                                              Changed()
                                          End If
                                      End Sub
        AddHandler clearGuides.Click, Sub()
                                          _guides.Clear()
                                          _pending = Nothing
                                          RefreshGuides()
                                          Changed()
                                      End Sub
        ' Switching the action drops a half-drawn guide.
        AddHandler _action.SelectionChanged, Sub()
                                                 _pending = Nothing
                                                 DrawOverlay()
                                             End Sub
        AddHandler _showMesh.Click, Sub() DrawScene()
        AddHandler host.SizeChanged, Sub() DrawOverlay()
        AddHandler host.MouseDown, Sub(sender As Object, e As MouseButtonEventArgs)
                                       ' A right or middle drag always orbits, and in navigate
                                       ' mode the left button orbits too. Capturing the mouse
                                       ' keeps MouseMove and MouseUp arriving while the pointer is
                                       ' outside the host.
                                       If e.ChangedButton = MouseButton.Right OrElse e.ChangedButton = MouseButton.Middle OrElse
                                               _action.SelectedIndex = 2 Then
                                           _dragStart = e.GetPosition(host)
                                           _yawStart = _yaw
                                           _pitchStart = _pitch
                                           host.CaptureMouse()
                                           e.Handled = True
                                           Return
                                       End If
                                       ' Picking is ignored while a run is in progress.
                                       If e.ChangedButton = MouseButton.Left AndAlso _cancellation Is Nothing Then
                                           PickInterval(e.GetPosition(host))
                                           e.Handled = True
                                       End If
                                   End Sub
        AddHandler host.MouseMove, Sub(sender As Object, e As MouseEventArgs)
                                       Dim position = e.GetPosition(host)
                                       ' Each move restarts from the angles saved on mouse down
                                       ' and applies the total offset from the drag start, so the
                                       ' view depends only on the pointer's current position.
                                       If _dragStart.HasValue Then
                                           _yaw = _yawStart
                                           _pitch = _pitchStart
                                           ModelPreviewNavigation.Orbit(_yaw, _pitch, position.X - _dragStart.Value.X,
                                               position.Y - _dragStart.Value.Y, 0.008)
                                           UpdateCamera()
                                           Return
                                       End If
                                       ' Hover is tracked only outside a drag. The hand cursor
                                       ' marks a pickable endpoint, except in navigate mode.
                                       _hover = HitInterval(position)
                                       host.Cursor = If(_hover.HasValue AndAlso _action.SelectedIndex <> 2, Cursors.Hand, Cursors.Arrow)
                                       DrawOverlay()
                                   End Sub
        AddHandler host.MouseUp, Sub()
                                     _dragStart = Nothing
                                     host.ReleaseMouseCapture()
                                 End Sub
        ' Losing capture in any other way also ends the drag, so later moves do not keep orbiting.
        AddHandler host.LostMouseCapture, Sub() _dragStart = Nothing
        AddHandler host.MouseWheel, Sub(sender As Object, e As MouseWheelEventArgs)
                                        ' Zoom is given _cameraTarget and _distance along with the
                                        ' mouse position in the viewport and the wheel delta;
                                        ' UpdateCamera then applies the camera state.
                                        ModelPreviewNavigation.Zoom(_camera, _viewport, e.GetPosition(_viewport), e.Delta,
                                            _cameraTarget, _distance)
                                        UpdateCamera()
                                        e.Handled = True
                                    End Sub
        ' Escape cancels a half-drawn guide. Delete removes the selected guide only when the guide
        ' list has keyboard focus and no run is active.
        AddHandler PreviewKeyDown, Sub(sender As Object, e As KeyEventArgs)
                                       If e.Key = Key.Escape Then
                                           _pending = Nothing
                                           DrawOverlay()
                                           e.Handled = True
                                       End If
                                       If e.Key = Key.Delete AndAlso _guideList.IsKeyboardFocusWithin AndAlso
                                               _guideList.SelectedIndex >= 0 AndAlso _cancellation Is Nothing Then
                                           _guides.RemoveAt(_guideList.SelectedIndex)
                                           RefreshGuides()
                                           Changed()
                                           e.Handled = True
                                       End If
                                   End Sub
        UpdateCamera()
        Return layout
    End Function

    ''' <summary>
    ''' Rebuilds the whole 3D content on every call: ambient light, the shared headlight, and result
    ''' meshes when a result exists and the mesh box is checked. Output mode 1 shows only the Solid;
    ''' the other modes show Roof and Base. Vertices go through Normalize, so meshes share the
    ''' overlay's coordinate space.
    ''' </summary>
    Private Sub DrawScene()
        _viewport.Children.Clear()
        Dim group As New Model3DGroup
        group.Children.Add(New AmbientLight(Color.FromRgb(165, 165, 165)))
        group.Children.Add(_headlight)
        If _result IsNot Nothing AndAlso _showMesh.IsChecked Then
            Dim parts = If(_mode.SelectedIndex = 1,
                {_result.Solid}, {_result.Roof, _result.Base})
            For Each part In parts
                Dim mesh As New MeshGeometry3D With {
                    .Positions = New Point3DCollection(part.Vertices.Select(AddressOf Normalize))}
                ' Each triangle adds its three vertex indices in A, B, C order.
                For Each triangle In part.Triangles
                    mesh.TriangleIndices.Add(triangle.A)
                    mesh.TriangleIndices.Add(triangle.B)
                    mesh.TriangleIndices.Add(triangle.C)
                Next
                ' The alpha of _color is replaced by 160 so the mesh is partly see-through and the
                ' overlay stays visible. Using the same material on the back face shows triangles
                ' from both sides.
                Dim modelColor = System.Drawing.Color.FromArgb(_color)
                Dim material As New DiffuseMaterial(New SolidColorBrush(
                    Color.FromArgb(160, modelColor.R, modelColor.G, modelColor.B)))
                group.Children.Add(New GeometryModel3D(mesh, material) With {.BackMaterial = material})
            Next
        End If
        _viewport.Children.Add(New ModelVisual3D() With {.Content = group})
        DrawOverlay()
    End Sub

#Region "Guides"
    Private ReadOnly _guides As New List(Of RoofBaseGuide)

    ''' <summary>
    ''' Rebuilds the guide list text in _guides order. Single needs every guide id to exist in
    ''' _source; this holds because each assignment of _source is preceded by clearing _guides or
    ''' sets it to Nothing.
    ''' </summary>
    Private Sub RefreshGuides()
        _guideList.Items.Clear()
        If _source Is Nothing Then Return
        For Each guide In _guides
            Dim first = _source.Intervals.Single(Function(i) i.Id = guide.First)
            Dim second = _source.Intervals.Single(Function(i) i.Id = guide.Second)
            _guideList.Items.Add(T("GuideRow", first.HoleName, first.Occurrence,
                second.HoleName, second.Occurrence))
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Centres the preview on the middle of the bounding box of all interval traces and scales by
    ''' its largest side, at least 1. For example, X from 100 to 300, Y from 50 to 90 and Z from -20
    ''' to 0 give centre (200, 70, -10) and scale 200, so (300, 70, -10) maps to (0.5, 0, 0). With
    ''' no trace points, the previous centre and scale stay.
    ''' </summary>
    Private Sub FitScene()
        If _source IsNot Nothing Then
            Dim points = _source.Intervals.SelectMany(Function(i) i.Trace).ToArray
            If points.Length > 0 Then
                _center = New GarmeRen.Point3D((points.Min(Function(p) p.X) + points.Max(Function(p) p.X)) / 2,
                    (points.Min(Function(p) p.Y) + points.Max(Function(p) p.Y)) / 2,
                    (points.Min(Function(p) p.Z) + points.Max(Function(p) p.Z)) / 2)
                ' The lower bound of 1 keeps a single point or a tiny extent from making Normalize
                ' divide by zero or blow up coordinates.
                _scale = Math.Max(1, Math.Max(points.Max(Function(p) p.X) -
                    points.Min(Function(p) p.X), Math.Max(points.Max(Function(p) p.Y) -
                    points.Min(Function(p) p.Y), points.Max(Function(p) p.Z) -
                    points.Min(Function(p) p.Z))))
            End If
        End If
        ' The camera target and distance return to their defaults; yaw and pitch are kept.
        _cameraTarget = New Media3D.Point3D(0, 0, 0)
        _distance = 3.5
        UpdateCamera()
        DrawScene()
    End Sub


    Private Function Normalize(point As GarmeRen.Point3D) As Media3D.Point3D
        Return New Media3D.Point3D((point.X - _center.X) / _scale,
            (point.Y - _center.Y) / _scale, (point.Z - _center.Z) / _scale)
    End Function

    Private Sub UpdateCamera()
        ModelPreviewNavigation.UpdateCamera(_camera, _cameraTarget,
            _yaw, _pitch, _distance, _headlight)
        DrawOverlay()
    End Sub

    ''' <summary>
    ''' Returns Nothing when Project cannot place the point on screen, and callers skip such points.
    ''' </summary>
    Private Function ProjectToScreen(point As GarmeRen.Point3D) As Point?
        Return ModelPreviewNavigation.Project(_camera, _viewport, Normalize(point))
    End Function

    ''' <summary>
    ''' Finds the current-category interval whose first or last trace point projects nearest the
    ''' mouse, within 14 pixels (compared as the squared distance 196). For example, endpoints 10
    ''' and 12 pixels away choose the one at 10, and one at 15 pixels is ignored. Because the
    ''' comparison is strict, ties keep the interval met first.
    ''' </summary>
    Private Function HitInterval(mouse As Point) As Integer?
        If _source Is Nothing Then Return Nothing
        Dim bestDistance = 14.0 * 14.0
        Dim bestId As Integer? = Nothing
        For Each interval In _source.Intervals.Where(
                Function(i) _rows.ContainsKey(i.Id))
            For Each endpoint In {interval.Trace.First, interval.Trace.Last}
                Dim projected = ProjectToScreen(endpoint)
                If projected Is Nothing Then Continue For
                Dim distance = (projected.Value - mouse).LengthSquared
                If distance < bestDistance Then
                    bestDistance = distance
                    bestId = interval.Id
                End If
            Next
        Next
        Return bestId
    End Function

    ''' <summary>
    ''' Handles a click according to the action mode. Pick mode toggles the hit interval. In guide
    ''' mode the first click marks a pending interval, clicking it again cancels, and a second
    ''' interval from another hole completes a guide. Navigate mode never reaches here, because
    ''' MouseDown orbits instead.
    ''' </summary>
    Private Sub PickInterval(mouse As Point)
        Dim id = HitInterval(mouse)
        If id Is Nothing Then Return
        If _action.SelectedIndex = 0 Then
            ChooseInterval(id.Value, CBool(Not _rows(id.Value).IsChecked))
        ElseIf _action.SelectedIndex = 1 Then
            If _pending IsNot Nothing AndAlso _pending.Value = id.Value Then
                _pending = Nothing
                DrawOverlay()
                Return
            End If
            Dim selected = _source.Intervals.Single(Function(i) i.Id = id.Value)
            ' Guides must join intervals of different holes. A second pick from the pending
            ' interval's hole is refused, and the pending pick stays.
            If _pending IsNot Nothing AndAlso _source.Intervals.Single(
                    Function(i) i.Id = _pending.Value).HoleKey = selected.HoleKey Then
                Localize(_status, TextBlock.TextProperty, "RoofBaseModel", "DifferentHoles")
                Return
            End If
            ' Checking the picked interval also unchecks the other intervals of its hole through
            ' ChooseInterval.
            ChooseInterval(id.Value, True)
            If _pending Is Nothing Then
                _pending = id.Value
                Localize(_status, TextBlock.TextProperty, "RoofBaseModel", "PickSecond")
                DrawOverlay()
            Else
                ' Guides are stored with the smaller id first, so a pair picked in either order is
                ' the same guide and is never added twice.
                Dim first = Math.Min(_pending.Value, id.Value)
                Dim second = Math.Max(_pending.Value, id.Value)
                If Not _guides.Any(Function(g) g.First = first AndAlso g.Second = second) Then
                    _guides.Add(New RoofBaseGuide(first, second))
                End If
                _pending = Nothing
                RefreshGuides()
                Changed()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Redraws the 2D overlay from scratch by projecting 3D points through the current camera. It
    ''' draws thin source traces, thick traces for checked or pending intervals, endpoint markers
    ''' and captions, and orange roof and base links for each guide. A segment is skipped when
    ''' either end cannot be projected.
    ''' </summary>
    Private Sub DrawOverlay()
        _overlay.Children.Clear()
        If _source Is Nothing Then Return
        Dim drawLine As Action(Of GarmeRen.Point3D, GarmeRen.Point3D, Brush, Double) =
            Sub(start, finish, stroke, thickness)
                Dim a = ProjectToScreen(start)
                Dim b = ProjectToScreen(finish)
                If a Is Nothing OrElse b Is Nothing Then Return
                _overlay.Children.Add(New Line With {
                    .X1 = a.Value.X, .Y1 = a.Value.Y, .X2 = b.Value.X, .Y2 = b.Value.Y,
                    .Stroke = stroke, .StrokeThickness = thickness
                })
            End Sub
        For Each segment In _source.Traces
            Dim rgb = System.Drawing.Color.FromArgb(segment.ColorArgb)
            drawLine(segment.StartPoint, segment.EndPoint,
                New SolidColorBrush(Color.FromRgb(rgb.R, rgb.G, rgb.B)), 1)
        Next
        Dim modelRows As IEnumerable(Of RoofBaseInterval) =
            _source.Intervals.Where(Function(i) _rows.ContainsKey(i.Id))
        For Each interval In modelRows
            Dim selected = _rows(interval.Id).IsChecked
            Dim pending = _pending IsNot Nothing AndAlso _pending.Value = interval.Id
            If selected.GetValueOrDefault() OrElse pending Then
                For i = 1 To interval.Trace.Length - 1
                    Dim rgb = System.Drawing.Color.FromArgb(interval.ColorArgb)
                    drawLine(interval.Trace(i - 1), interval.Trace(i),
                        New SolidColorBrush(Color.FromRgb(rgb.R, rgb.G, rgb.B)), 4)
                Next
            End If
            ' ends is a new array, so reversing it leaves the trace untouched. Afterwards index 0
            ' is the higher end (larger Z), which gets the salmon marker and the caption when
            ' selected; index 1 is the lower end, shown in blue.
            Dim ends = {interval.Trace.First, interval.Trace.Last}
            If ends(0).Z < ends(1).Z Then Array.Reverse(ends)
            For endIndex = 0 To 1
                Dim projected = ProjectToScreen(ends(endIndex))
                If projected Is Nothing Then Continue For

                ' Markers of the hovered interval grow from 9 to 13 pixels. A pending interval is
                ' lime green whatever its check state, and an unchecked one is grey.
                Dim markerSize = If(_hover IsNot Nothing AndAlso _hover.Value = interval.Id,
                    13.0, 9.0)
                Dim marker As New Ellipse With {
                    .Width = markerSize, .Height = markerSize,
                    .Stroke = PreviewBrush("Text"), .StrokeThickness = 1,
                    .Fill = If(pending, Brushes.LimeGreen, If(selected.GetValueOrDefault(),
                        If(endIndex = 0, Brushes.Salmon, Brushes.DeepSkyBlue), Brushes.DimGray))
                }
                ' Offsetting by half the size centres the circle on the projected point.
                Canvas.SetLeft(marker, projected.Value.X - markerSize / 2)
                Canvas.SetTop(marker, projected.Value.Y - markerSize / 2)
                _overlay.Children.Add(marker)

                If endIndex = 0 Then
                    Dim caption As New TextBlock With {
                        .Text = interval.HoleName & " #" & interval.Occurrence,
                        .Foreground = If(selected.GetValueOrDefault(), PreviewBrush("Text"), PreviewBrush("Muted")),
                        .FontSize = 11
                    }
                    Canvas.SetLeft(caption, projected.Value.X + 8)
                    Canvas.SetTop(caption, projected.Value.Y - 15)
                    _overlay.Children.Add(caption)
                End If
            Next
        Next
        For Each guide In _guides
            Dim first = _source.Intervals.Single(Function(i) i.Id = guide.First)
            Dim second = _source.Intervals.Single(Function(i) i.Id = guide.Second)
            ' If Contact raises ArgumentException for either end, that guide's links are left
            ' undrawn and the rest of the overlay still appears.
            Try
                Dim contact1 = first.Contact()
                Dim contact2 = second.Contact()
                drawLine(contact1.Roof, contact2.Roof, Brushes.Orange, 2.5)
                drawLine(contact1.Base, contact2.Base, Brushes.Orange, 2.5)
            Catch ex As ArgumentException
            End Try
        Next
    End Sub


    ''' <summary>
    ''' Formats args into the text found under key in the RoofBaseModel localization section.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("RoofBaseModel", key, args)
    End Function

    ''' <summary>
    ''' Adds a wrapping caption for key, localized through Localized and coloured from the
    ''' AppForegroundBrush resource.
    ''' </summary>
    Private Shared Sub Label(panel As Panel, key As String)
        Dim caption = Localized(New TextBlock With {
            .Text = T(key), .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 7, 0, 4)
        }, TextBlock.TextProperty, "RoofBaseModel", key)
        caption.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        panel.Children.Add(caption)
    End Sub

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _refresh As Action(Of Integer)
    Private ReadOnly _settings As New StackPanel
    Private ReadOnly _holes As New StackPanel
    Private ReadOnly _holeChoices As SondeoModelChoices
    Private _activityRefreshPending As Boolean
    Private ReadOnly _category As New ComboBox With {.Margin = New Thickness(0, 4, 0, 6)}
    Private ReadOnly _field As New ComboBox With {.Margin = New Thickness(0, 4, 0, 6)}
    Private ReadOnly _intervals As New StackPanel
    ''' <summary>
    ''' Maps interval ids to the check boxes of the selected category only. Being a key here is what
    ''' makes an interval drawn as a row, hit-testable and selectable.
    ''' </summary>
    Private ReadOnly _rows As New Dictionary(Of Integer, CheckBox)
    Private ReadOnly _upper As New ComboBox With {.DisplayMemberPath = NameOf(UpperChoice.Name),
        .Margin = New Thickness(0, 4, 0, 6)}
    ''' <summary>
    ''' Initial step and extrapolation texts; later reads parse them with the current culture.
    ''' </summary>
    Private ReadOnly _step As New TextBox With {.Text = "10"}
    Private ReadOnly _range As New TextBox With {.Text = "0"}
    Private ReadOnly _name As New TextBox
    Private ReadOnly _mode As New ComboBox
    Private ReadOnly _allowEnds As New CheckBox With {.Margin = New Thickness(0, 6, 0, 6)}
    Private ReadOnly _preview As New Button With {.Margin = New Thickness(3), .Padding = New Thickness(8)}
    Private ReadOnly _generate As New Button With {.Margin = New Thickness(3), .Padding = New Thickness(8)}
    Private ReadOnly _close As New Button With {.Margin = New Thickness(3), .Padding = New Thickness(8)}
    Private ReadOnly _status As New TextBlock With {
        .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 4)}
    Private ReadOnly _progress As New ProgressBar With {.Height = 10}
    Private _source As RoofBaseSource
    Private _result As RoofBaseResult
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' _updating starts True, so the selection and text events raised while the constructor fills
    ''' the controls do nothing until setup ends.
    ''' </summary>
    Private _updating As Boolean = True
    ''' <summary>
    ''' _active becomes False once the project is deactivated. _closeRequested records a close
    ''' attempted during a run, which RunAsync completes when the run ends.
    ''' </summary>
    Private _active As Boolean = True
    Private _closeRequested As Boolean
    ''' <summary>
    ''' Initial ARGB colour handed to the colour button; _color then follows the button.
    ''' </summary>
    Private _color As Integer = -3827118
    Private ReadOnly _modelColor As ModelColorButton

    ''' <summary>
    ''' Sets up the window, builds the settings column and the preview column, and wires the
    ''' handlers. It ends by enabling events and restoring the remembered calculation.
    ''' </summary>
    Public Sub New(project As ProyectoGeom, groups As IEnumerable(Of Integer),
            refresh As Action(Of Integer), Optional preferencesPath As String = Nothing)
        _project = project
        _refresh = refresh
        _calculationPreferences = New RoofBaseCalculationPreferences(preferencesPath)
        Localize(Me, TitleProperty, "RoofBaseModel", "Title")
        Width = 1280
        Height = 860
        MinWidth = 1020
        MinHeight = 650
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ShowInTaskbar = False
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        UseRecMinDialogStyle()
        FontSize = 13
        ' These assignments clamp the sizes set above to the work area less 36 pixels, so the
        ' window also fits smaller screens.
        Width = Math.Min(1280, SystemParameters.WorkArea.Width - 36)
        Height = Math.Min(860, SystemParameters.WorkArea.Height - 36)
        MinWidth = Math.Min(1000, SystemParameters.WorkArea.Width - 36)
        MinHeight = Math.Min(650, SystemParameters.WorkArea.Height - 36)
        MaxHeight = SystemParameters.WorkArea.Height - 36
        MaxWidth = SystemParameters.WorkArea.Width - 36
        Dim layout As New Grid
        layout.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(0.38, GridUnitType.Star), .MinWidth = 330})
        layout.ColumnDefinitions.Add(New ColumnDefinition())

        Dim leftPanel As New DockPanel With {.Margin = New Thickness(0, 0, 12, 0)}
        Dim footer As New StackPanel
        Dim statusScroll = WorkspaceScroll(_status)
        statusScroll.MaxHeight = 60
        footer.Children.Add(statusScroll)
        footer.Children.Add(_progress)
        Dim buttons As New WrapPanel
        Localize(_preview, ContentControl.ContentProperty, "RoofBaseModel", "Preview")
        Localize(_generate, ContentControl.ContentProperty, "RoofBaseModel", "Generate")
        Localize(_close, ContentControl.ContentProperty, "RoofBaseModel", "Close")
        For Each commandButton In {_preview, _generate, _close}
            commandButton.MinHeight = 36
            commandButton.Padding = New Thickness(14, 8, 14, 8)
            buttons.Children.Add(commandButton)
        Next
        ModelingHelpDialog.Attach(Me, buttons, "RoofBase")
        buttons.HorizontalAlignment = HorizontalAlignment.Right
        SetPrimaryAction(_generate)
        _progress.Height = 6
        _progress.Margin = New Thickness(0, 4, 0, 10)
        footer.Margin = New Thickness(0, 12, 0, 0)
        footer.Children.Add(buttons)
        leftPanel.Children.Add(WorkspaceScroll(_settings))
        layout.Children.Add(leftPanel)

        ' A Nothing groups argument is treated as no preselected groups.
        Dim selectedGroups = If(groups, Enumerable.Empty(Of Integer)()).ToHashSet()
        Dim holesSection As New Expander With {.Header = T("Boreholes"), .IsExpanded = True}
        holesSection.Content = New ScrollViewer With {
            .Content = _holes, .MaxHeight = 125,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto
        }
        Localize(holesSection, HeaderedContentControl.HeaderProperty, "RoofBaseModel", "Boreholes")
        _settings.Children.Add(holesSection)
        ' SondeoModelChoices fills _holes with check boxes tagged with Sondeo objects, labelled by
        ' Id (or Nombre when Id is blank) plus the group name, and receives ReloadSource as its
        ' callback.
        _holeChoices = New SondeoModelChoices(project, _holes, selectedGroups,
            Function(hole) $"{If(String.IsNullOrWhiteSpace(hole.Id), hole.Nombre, hole.Id)} — {project.Sondeos.Groups(hole.GroupIndex).Name}",
            AddressOf ReloadSource)
        _holeChoices.Refresh()
        Dim reload = Localized(New Button With {.Content = T("Reload"), .Margin = New Thickness(0, 5, 0, 4), .Padding = New Thickness(5)},
            ContentControl.ContentProperty, "RoofBaseModel", "Reload")
        _settings.Children.Add(reload)
        AddHandler reload.Click, Sub() ReloadSource()

        Label(_settings, "Field")
        _settings.Children.Add(_field)
        ' The Tag strings are the field names passed to Capture and stored in memory.
        _field.Items.Add(New ComboBoxItem With {
            .Content = LithologyModelDialog.T("Lithologies"),
            .Tag = "@lithology"})
        _field.Items.Add(New ComboBoxItem With {
            .Content = LithologyModelDialog.T("Zones"),
            .Tag = "@zones"})
        _field.SelectedIndex = 0

        Label(_settings, "Category")
        _settings.Children.Add(_category)
        Label(_settings, "Intervals")
        _settings.Children.Add(New ScrollViewer With {.Content = _intervals, .MaxHeight = 210,
            .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        _allowEnds.Content = Localized(New TextBlock With {.Text = T("AllowEnds"), .TextWrapping = TextWrapping.Wrap},
            TextBlock.TextProperty, "RoofBaseModel", "AllowEnds")
        _settings.Children.Add(_allowEnds)

        Label(_settings, "Name")
        _settings.Children.Add(_name)
        Label(_settings, "Output")
        For Each mode In {"Surfaces", "Volume", "Both"}
            _mode.Items.Add(LocalizedChoice("RoofBaseModel", mode))
        Next
        _mode.SelectedIndex = 0
        _settings.Children.Add(_mode)
        Label(_settings, "Step")
        _settings.Children.Add(_step)
        Label(_settings, "Extrapolation")
        _settings.Children.Add(_range)
        Label(_settings, "UpperLimit")
        _settings.Children.Add(_upper)

        ' The button is created with the initial colour, and reading it back keeps _color equal to
        ' what the button shows.
        _modelColor = ModelColorButton.AddTo(_settings, ModelColors, _color, "Model")
        _color = _modelColor.SelectedColorArgb
        For Each item As Control In New Object() {_field, _category, _upper, _mode, _step, _range, _name}
            item.Foreground = Brushes.Black
            item.Background = Brushes.White
        Next
        _allowEnds.SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        AddHandler _modelColor.ColorChanged, Sub(argb)
                                                 _color = argb
                                                 DrawScene()
                                             End Sub

        Dim sceneBorder = DialogCard(CreateScene(), 12)
        Grid.SetColumn(sceneBorder, 1)
        layout.Children.Add(sceneBorder)

        Content = WorkspaceShell("Hint", layout, footer, "RoofBaseModel")
        ' A category change rebuilds the rows and a field change recaptures the source; the other
        ' inputs only invalidate the result.
        AddHandler _category.SelectionChanged, Sub() RefreshIntervals()
        AddHandler _field.SelectionChanged, Sub() ReloadSource()
        For Each box In {_step, _range, _name}
            AddHandler box.TextChanged, Sub() Changed()
        Next
        AddHandler _upper.SelectionChanged, Sub() Changed()
        AddHandler _mode.SelectionChanged, Sub() Changed()
        AddHandler _allowEnds.Click, Sub() Changed()
        AddHandler _preview.Click, Async Sub() Await RunAsync(False)
        AddHandler _generate.Click, Async Sub() Await RunAsync(True)
        AddHandler _close.Click, Sub() Close()
        ' Closing during a run becomes a cancellation. The close is refused now, and RunAsync
        ' closes the window in its Finally block once the run has stopped.
        AddHandler Closing, Sub(sender, e)
                                If _cancellation IsNot Nothing Then
                                    _closeRequested = True
                                    _cancellation.Cancel()
                                    e.Cancel = True
                                End If
                            End Sub
        ' The project handler is removed when the window closes, so later project changes no
        ' longer reach this dialog.
        AddHandler _project.ProyectoModificado, AddressOf ProjectChanged
        AddHandler Closed, Sub()
                               RemoveHandler _project.ProyectoModificado, AddressOf ProjectChanged
                           End Sub
        ' Handlers become active only here, just before the memory is restored.
        _updating = False
        RestoreLastCalculation()
    End Sub

    ''' <summary>
    ''' Returns the holes whose box is checked and whose Sondeo is Active.
    ''' </summary>
    Private Function SelectedHoles() As Sondeo()
        Return _holes.Children.OfType(Of CheckBox).
            Where(Function(c) CBool(c.IsChecked AndAlso CType(c.Tag, Sondeo).Active)).
            Select(Function(c) CType(c.Tag, Sondeo)).ToArray
    End Function

    ''' <summary>
    ''' Returns the checked intervals of the current category in source order; intervals without a
    ''' row count as unchecked.
    ''' </summary>
    Private Function SelectedIntervals() As RoofBaseInterval()
        If _source Is Nothing Then Return {}
        Return _source.Intervals.Where(
            Function(i) CBool(If(_rows.ContainsKey(i.Id),
                _rows(i.Id).IsChecked, False))).ToArray
    End Function

    ''' <summary>
    ''' Recaptures the source from the selected holes and field. It does nothing while events are
    ''' suppressed, a run is active, the dialog is deactivated or the project is disposed. The
    ''' result, guides and pending pick are cleared first, because they refer to interval ids of the
    ''' old source.
    ''' </summary>
    Private Sub ReloadSource()
        If _updating OrElse _cancellation IsNot Nothing OrElse
                Not _active OrElse _project.IsDisposed Then Return
        _result = Nothing
        _guides.Clear()
        _pending = Nothing
        RefreshGuides()
        Try
            _source = RoofBaseModelOperations.Capture(_project, SelectedHoles(),
                CStr(CType(_field.SelectedItem, ComboBoxItem).Tag))
            Dim category As String = TryCast(_category.SelectedItem, String)
            ' _updating stops the ItemsSource and SelectedItem changes from running
            ' RefreshIntervals, which is then called once explicitly below.
            _updating = True
            Dim categories = _source.Intervals.Select(Function(i) i.Category).
                Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(
                Function(s As String) s).ToArray
            ' Categories are made distinct ignoring case and sorted. The previous category is kept
            ' when it is still present in any casing; otherwise the first one is chosen.
            _category.ItemsSource = categories
            _category.SelectedItem = categories.FirstOrDefault(
                Function(s) String.Equals(s, category, StringComparison.OrdinalIgnoreCase))
            If _category.SelectedIndex < 0 AndAlso categories.Length > 0 Then _category.SelectedIndex = 0
            _updating = False
            RefreshUpper()
            RefreshIntervals()
            FitScene()
        Catch ex As Exception
            ' On failure, all source-dependent state is cleared so nothing refers to stale
            ' intervals, and the error is shown.
            _updating = True
            _category.ItemsSource = Nothing
            _source = Nothing
            _rows.Clear()
            _intervals.Children.Clear()
            _updating = False
            ShowError(ex)
            DrawScene()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the interval rows for the selected category and drops guides and the pending pick.
    ''' A row starts checked only when it is confirmed and is the sole interval of its hole in this
    ''' category. For example, a hole with two clay intervals starts with neither checked, while a
    ''' hole with one confirmed clay interval starts with it checked.
    ''' </summary>
    Private Sub RefreshIntervals()
        If _updating OrElse _source Is Nothing Then Return
        _updating = True
        _guides.Clear()
        _pending = Nothing
        _rows.Clear()
        _intervals.Children.Clear()
        Dim category As String = TryCast(_category.SelectedItem, String)
        Dim items = _source.Intervals.Where(Function(i) String.Equals(i.Category, category,
            StringComparison.OrdinalIgnoreCase)).ToArray
        For Each interval In items
            Dim text = T("IntervalRow", interval.HoleName, interval.Occurrence,
                interval.FromDepth, interval.ToDepth)
            If Not interval.Confirmed Then text &= " · " & T("Unconfirmed")
            Dim onlyByHole = items.Count(Function(i) i.HoleKey = interval.HoleKey) = 1
            Dim check As New CheckBox With
                {.Tag = interval.Id, .Content = New TextBlock With {.Text = text, .TextWrapping = TextWrapping.Wrap},
                .IsChecked = onlyByHole AndAlso interval.Confirmed, .Margin = New Thickness(0, 3, 0, 3)}
            check.SetResourceReference(ForegroundProperty, "AppForegroundBrush")
            ' A Click has already toggled IsChecked, so its new value is passed as the requested
            ' state.
            AddHandler check.Click, Sub() ChooseInterval(interval.Id, CBool(check.IsChecked))
            _rows.Add(interval.Id, check)
            _intervals.Children.Add(check)
        Next
        ' A non-zero colour from the first interval is passed to the colour button's
        ' SetDefaultColor.
        If items.Length > 0 AndAlso items(0).ColorArgb <> 0 Then
            _modelColor.SetDefaultColor(items(0).ColorArgb)
        End If
        ' The name resets to the category's default text whenever the rows are rebuilt.
        _name.Text = T("DefaultName", category)
        _updating = False
        RefreshGuides()
        Changed()
    End Sub

    ''' <summary>
    ''' Sets one interval's check state; including an interval unchecks its siblings with the same
    ''' HoleKey, leaving that hole with only this interval checked. Afterwards, a pending pick that
    ''' is no longer checked is dropped and every guide with an unchecked end is removed. id must be
    ''' a key of _rows.
    ''' </summary>
    Private Sub ChooseInterval(id As Integer, include As Boolean)
        If _cancellation IsNot Nothing OrElse _source Is Nothing Then Return
        Dim chosen = _source.Intervals.Single(Function(i) i.Id = id)
        _updating = True
        If include Then
            For Each otherId In _source.Intervals.
                Where(Function(i) i.HoleKey = chosen.HoleKey AndAlso i.Id <> id).Select(Function(i) i.Id)
                If _rows.ContainsKey(otherId) Then _rows(otherId).IsChecked = False
            Next
        End If
        _rows(id).IsChecked = include
        If _pending IsNot Nothing AndAlso Not _rows(_pending.Value).IsChecked Then _pending = Nothing
        Dim selected = SelectedIntervals.Select(Function(i) i.Id).ToHashSet
        _guides.RemoveAll(Function(g) Not selected.Contains(g.First) OrElse Not selected.Contains(g.Second))
        _updating = False
        RefreshGuides()
        Changed()
    End Sub

    ''' <summary>
    ''' Rebuilds the upper-limit choices: a no-limit entry first, then one entry per reference from
    ''' SurfaceEnvelopeOperations.Sources, with its group looked up now. The selection resets to no
    ''' limit.
    ''' </summary>
    Private Sub RefreshUpper()
        Dim choices As New List(Of UpperChoice) From
            {New UpperChoice With {.Name = T("NoUpperLimit")}}
        For Each reference In SurfaceEnvelopeOperations.Sources(_project)
            Dim group = _project.GetGroup(reference.Tipo, reference.GroupIndex)
            choices.Add(New UpperChoice With {
                .Name = group.Name, .Reference = reference, .Group = group
            })
        Next
        _upper.ItemsSource = choices
        _upper.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Any input change drops the previewed result, reports the counts of selected intervals and
    ''' guides, and redraws. It does nothing while suppressed or during a run.
    ''' </summary>
    Private Sub Changed()
        If _updating OrElse _cancellation IsNot Nothing Then Return
        _result = Nothing
        Localize(_status, TextBlock.TextProperty, "RoofBaseModel", "Pending",
            SelectedIntervals.Length, _guides.Count)
        DrawScene()
    End Sub

    ''' <summary>
    ''' Reacts to project changes on the UI thread. When _holeChoices.Refresh reports a change, a
    ''' reload is flagged. An idle dialog reloads at once; during a run it cancels and clears the
    ''' source, and the flag stays set so RunAsync's Finally calls back here to reload. Without a
    ''' hole change, a source that no longer Matches the project only drops the result and reports
    ''' it.
    ''' </summary>
    Private Sub ProjectChanged()
        ' The event may arrive on another thread, so the call is posted to the dispatcher and this
        ' call returns.
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(AddressOf ProjectChanged))
            Return
        End If
        If Not _active OrElse _project.IsDisposed Then Return
        If _holeChoices.Refresh() Then _activityRefreshPending = True
        If _activityRefreshPending Then
            If _cancellation Is Nothing Then
                _activityRefreshPending = False
                ReloadSource()
            Else
                _cancellation.Cancel()
                _result = Nothing
                _source = Nothing
                _rows.Clear()
                _intervals.Children.Clear()
                _guides.Clear()
                _pending = Nothing
                DrawScene()
            End If
        ElseIf _source IsNot Nothing AndAlso Not _source.Matches(_project) Then
            _result = Nothing
            Localize(_status, TextBlock.TextProperty, "RoofBaseModel", "ChangedSource")
            DrawScene()
        End If
    End Sub

    ''' <summary>
    ''' Marks the dialog inactive and closes it. During a run, the Closing handler refuses the close
    ''' and cancels the run, so the window is hidden until RunAsync closes it.
    ''' </summary>
    Public Sub DeactivateProject()
        _active = False
        Close()
        If _cancellation IsNot Nothing Then Hide()
    End Sub

    ''' <summary>
    ''' Locks the inputs and scene toolbar during a run and turns the close button into Cancel,
    ''' which works through the Closing handler.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean)
        _settings.IsEnabled = Not busy
        _sceneToolbar.IsEnabled = Not busy
        _preview.IsEnabled = Not busy
        _generate.IsEnabled = Not busy
        Localize(_close, ContentControl.ContentProperty, "RoofBaseModel", If(busy, "Cancel", "Close"))
        _progress.IsIndeterminate = busy
    End Sub

    ''' <summary>
    ''' Maps an exception message to status text. Keys of this dialog are translated directly. A few
    ''' ArgumentException keys use the LithologyModelDialog texts inside the Failed template, and
    ''' any other message goes into Failed as it is.
    ''' </summary>
    Private Shared Function ErrorText(ex As Exception) As String
        Dim message = ex.Message
        Return If({"NeedContacts", "InvalidContacts", "InvalidParameters",
            "ConflictingContacts", "NeedArea", "TooDense", "InvalidGuide",
            "ConflictingGuides", "CrossingGuides", "EmptyModel", "InvalidVolume",
            "CrossingSurfaces", "ChangedSource", "InvalidName",
            "UnconfirmedContacts"}.Contains(message), T(message),
            T("Failed", If(TypeOf ex Is ArgumentException AndAlso
                {"InvalidIntervals", "InvalidTrajectory", "InvalidUpperSurface",
                    "ChangedUpperSurface", "ZoneReadFailed"}.Contains(message),
                LithologyModelDialog.T(message), message)))
    End Function

    ''' <summary>
    ''' A message that is itself one of this dialog's keys is set through Localize with that key;
    ''' composite text is assigned as plain text.
    ''' </summary>
    Private Sub ShowError(ex As Exception)
        Dim text = ErrorText(ex)
        If text <> T(ex.Message) Then
            _status.Text = text
        Else
            Localize(_status, TextBlock.TextProperty, "RoofBaseModel", ex.Message)
        End If
    End Sub

    ''' <summary>
    ''' Runs one generation, and commit True also adds the result to the project. The inputs are
    ''' checked on the UI thread before the busy state begins, so these errors appear without
    ''' locking the dialog.
    ''' </summary>
    Private Async Function RunAsync(commit As Boolean) As Task
        If _cancellation IsNot Nothing OrElse Not _active OrElse _project.IsDisposed Then Return
        _progress.Value = 0
        _progress.IsIndeterminate = False
        Dim source = _source
        Dim intervals As RoofBaseInterval()
        Dim contacts As RoofBaseContact()
        Dim options As RoofBaseOptions
        Try
            If source Is Nothing OrElse Not source.Matches(_project) Then
                Throw New ArgumentException("ChangedSource")
            End If
            intervals = SelectedIntervals()
            If intervals.Any(Function(i) Not i.Confirmed) AndAlso Not _allowEnds.IsChecked Then
                Throw New ArgumentException("UnconfirmedContacts")
            End If
            ' Contacts are taken on the UI thread, so the worker never reads rows or controls.
            contacts = intervals.Select(Function(i) i.Contact()).ToArray
            Dim stepSize As Double
            Dim extension As Double
            If Not Double.TryParse(_step.Text, NumberStyles.Float, CultureInfo.CurrentCulture, stepSize) OrElse
                    Not Double.TryParse(_range.Text, NumberStyles.Float, CultureInfo.CurrentCulture, extension) Then
                Throw New ArgumentException("InvalidParameters")
            End If
            options = New RoofBaseOptions(stepSize, extension, _color)
            If String.IsNullOrWhiteSpace(_name.Text) Then Throw New ArgumentException("InvalidName")
        Catch ex As Exception
            _progress.Value = 0
            _progress.IsIndeterminate = False
            ShowError(ex)
            Return
        End Try
        ' Guides, name and mode are copied before awaiting, so the worker uses fixed values.
        Dim guides = _guides.ToArray
        Dim modelName = _name.Text.Trim
        Dim mode = _mode.SelectedIndex
        Dim upperLimit As LithologyModelOperations.UpperLimitSnapshot = Nothing
        ' A non-null _cancellation is the busy marker that the other methods check; it is cleared
        ' only in Finally.
        Dim cancellation As New CancellationTokenSource
        _cancellation = cancellation
        SetBusy(True)
        Localize(_status, TextBlock.TextProperty, "RoofBaseModel", "Working")
        Try
            Dim upper = TryCast(_upper.SelectedItem, UpperChoice)
            If upper IsNot Nothing AndAlso upper.Reference.HasValue Then
                ' The upper surface is captured on the UI thread. Its group must still be the one
                ' listed when RefreshUpper ran, otherwise the run is refused as
                ' ChangedUpperSurface.
                upperLimit = LithologyModelOperations.CaptureUpperLimit(_project, upper.Reference.Value, cancellation.Token)
                If upper.Group IsNot upperLimit.Group Then Throw New ArgumentException("ChangedUpperSurface")
            End If
            Dim result = Await Task.Run(Function()
                                            ' Preparing the upper faces and generating the model
                                            ' both run on the worker.
                                            Dim faces As ProjectionFace() = If(upperLimit Is Nothing, Nothing, upperLimit.Prepare.Invoke())
                                            Return RoofBaseModel.Generate(contacts, guides, options, faces, cancellation.Token, Nothing)
                                        End Function, cancellation.Token)
            ' After the await, the run counts as canceled if cancellation was requested, the
            ' dialog was deactivated or asked to close, or the project was disposed. The source
            ' and the upper surface must still match the project before the result is used.
            cancellation.Token.ThrowIfCancellationRequested()
            If Not _active OrElse _closeRequested OrElse _project.IsDisposed Then Throw New OperationCanceledException
            If Not source.Matches(_project) Then Throw New ArgumentException("ChangedSource")
            If upperLimit IsNot Nothing AndAlso Not upperLimit.Matches(_project) Then
                Throw New ArgumentException("ChangedUpperSurface")
            End If
            _result = result
            DrawScene()
            ' Adds the result under the chosen name and output mode, then passes the last returned
            ' id to the refresh callback.
            If commit Then
                Dim ids = RoofBaseModelOperations.AddResult(_project, result, modelName, mode,
                    T("Title"), T("Roof"), T("Base"), T("Solid"))
                _refresh.Invoke(ids.Last())
            End If
            ' The memory is saved for previews too; a save failure is appended to the report
            ' instead of failing the run.
            Dim memory = SaveLastCalculation()
            ' The extension report appears only when a positive extrapolation was requested. It
            ' gives the minimum and maximum reached against the requested value and whether the
            ' extension was limited.
            Dim extensionText = If(result.RequestedExtension > 0,
                Environment.NewLine & T("ExtensionReport", result.MinimumExtension, result.MaximumExtension,
                    result.RequestedExtension) & " " & T(If(result.ExtensionLimited, "ExtensionLimited", "ExtensionFull")),
                "")
            Localize(_status, TextBlock.TextProperty, "RoofBaseModel", If(commit, "Finished", "Report"),
                intervals.Length, result.Roof.Triangles.Count, result.Area, result.Volume,
                result.ExtrapolatedArea, result.MaxRoofResidual, result.MaxBaseResidual,
                result.MissingContacts, result.ClippedNodes, result.MeanPlaneDip, extensionText & memory)
        Catch ex As OperationCanceledException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "RoofBaseModel", "Canceled")
        Catch ex As Exception
            _progress.Value = 0
            _progress.IsIndeterminate = False
            _result = Nothing
            ShowError(ex)
            DrawScene()
        Finally
            ' _cancellation is cleared before SetBusy, so the calls that follow see the idle
            ' state. A pending project refresh is then replayed, and a close requested during the
            ' run is completed.
            _cancellation = Nothing
            cancellation.Dispose()
            SetBusy(False)
            If _activityRefreshPending Then ProjectChanged()
            If _closeRequested OrElse Not _active OrElse _project.IsDisposed Then Close()
        End Try
    End Function
End Class
