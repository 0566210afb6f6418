' Builds a dialog that lofts a set of captured section lines into one 3D mesh model, previews it
' in an orthographic WPF viewport, and lets the user draw guides that tie a vertex on one section
' profile to a vertex on the next. PreviewAsync drives the flow: it reads the end-closure
' parameters, captures the sources into _snapshot, inspects them on a background task to get
' _profiles, then generates the loft into _result, clips it by an optional upper surface, and
' redraws. Editing a parameter or the upper-limit choice calls InvalidatePreview, which drops
' _result, _profiles and pending picks, so Generate cannot add an out-of-date mesh. While a
' calculation runs, a non-null _cancellation blocks new previews, guide edits and generation.
' Closing the window during that time cancels the work and closes only once it has stopped.
' Generate rechecks the sources and the upper surface against the captured snapshots before it
' adds the model to the project and raises ModelGenerated.
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports MelviLor
Imports GalvaRo.Lines
Imports RMFreeCore.Localization

Partial Public Class SectionLoftDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Guides in the order the user added them. The rows of _guideList follow this order, so a
    ''' selected row index is also an index here. ReadParameters copies the list into the loft
    ''' parameters, and PickGuideVertex stops adding at 512 entries.
    ''' </summary>
    ReadOnly _guides As New List(Of LoftGuide)
    ''' <summary>
    ''' Profiles returned by SectionLoft.Inspect, in loft order. Profiles are looked up by
    ''' SourceIndex, and two sections count as adjacent when their positions in this array differ by
    ''' one. InvalidatePreview empties it.
    ''' </summary>
    Private _profiles As LoftProfile() = Array.Empty(Of LoftProfile)
    ReadOnly _drawGuides As New CheckBox With {.Margin = New Thickness(5), .VerticalAlignment = VerticalAlignment.Center}
    ReadOnly _showMesh As New CheckBox With {.IsChecked = True, .Margin = New Thickness(5), .VerticalAlignment = VerticalAlignment.Center}
    ReadOnly _guideList As New ListBox With {.MaxHeight = 82, .Margin = New Thickness(0, 4, 0, 4)}
    ReadOnly _deleteGuide As New Button With {.Padding = New Thickness(6), .Margin = New Thickness(3)}
    ReadOnly _clearGuides As New Button With {.Padding = New Thickness(6), .Margin = New Thickness(3)}
    ''' <summary>
    ''' Transparent 2D layer stacked over _viewport. It draws vertex dots, guides and the pick
    ''' rubber band with the same projection as the 3D scene.
    ''' </summary>
    ReadOnly _guideOverlay As New GuideOverlay
    ''' <summary>
    ''' Center and largest extent of the bounding box that DrawPreview last fitted.
    ''' ProjectGuidePoint divides by the same values, so overlay dots stay on the rendered vertices.
    ''' </summary>
    Private _previewCenter As GarmeRen.Point3D
    Private _previewScale As Double = 1
    ''' <summary>
    ''' First vertex of a guide that is waiting for its second pick, or Nothing. While it is set,
    ''' Generate stays disabled.
    ''' </summary>
    Private _pendingVertex As GuideVertex
    Private _hoverVertex As GuideVertex
    ''' <summary>
    ''' Screen positions of every profile vertex. UpdateGuideOverlay rebuilds this list, and only
    ''' while guide drawing is on. HitGuideVertex searches it.
    ''' </summary>
    Private _pickVertices As New List(Of ProjectedVertex)
    ReadOnly _upperLimit As New ComboBox With {.DisplayMemberPath = "Name"}
    ''' <summary>
    ''' Upper-limit state that the last successful preview captured. Generate rejects the result if
    ''' the project no longer matches it.
    ''' </summary>
    Private _upperSnapshot As LithologyModelOperations.UpperLimitSnapshot
    ReadOnly _project As ProyectoGeom
    ''' <summary>
    ''' Distinct source references. The n-th entry and the n-th captured LoftSection describe the
    ''' same line, and a profile's SourceIndex indexes both arrays.
    ''' </summary>
    ReadOnly _sources As GarmeRen.EntityRef()
    ReadOnly _preferences As SectionLoftPreferences
    ReadOnly _name As New TextBox
    ReadOnly _first As New ComboBox
    ReadOnly _last As New ComboBox
    ReadOnly _firstLength As New TextBox With {.Text = "10"}
    ReadOnly _lastLength As New TextBox With {.Text = "10"}
    ReadOnly _firstRound As New TextBox With {.Text = "1"}
    ReadOnly _lastRound As New TextBox With {.Text = "1"}
    ReadOnly _steps As New TextBox With {.Text = "8"}
    ReadOnly _preview As New Button
    ReadOnly _generate As New Button
    ReadOnly _colorButton As New Button
    ReadOnly _colorSwatch As New Border With {.Width = 18, .Height = 18, .Margin = New Thickness(0, 0, 8, 0), .BorderBrush = Brushes.Gray, .BorderThickness = New Thickness(1)}
    ReadOnly _close As New Button
    ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 8, 0, 8)}
    ReadOnly _order As New ListBox With {.MaxHeight = 100}
    ReadOnly _viewport As New Viewport3D
    Private _previewMode As PreviewMode = PreviewMode.Smooth
    ''' <summary>
    ''' The near and far planes suit the normalized preview space, where DrawPreview scales the
    ''' model so its largest extent is 1.
    ''' </summary>
    ReadOnly _camera As New OrthographicCamera With {.NearPlaneDistance = 1 / 1000, .FarPlaneDistance = 1000}
    ''' <summary>
    ''' Controls that SetBusy disables during a calculation. AddField and CreateGuideToolbar fill
    ''' it.
    ''' </summary>
    ReadOnly _controls As New List(Of Control)
    Private _result As SectionLoftResult
    ''' <summary>
    ''' Sections captured at the start of the last preview. Both the background loft and the change
    ''' check in Generate read them.
    ''' </summary>
    Private _snapshot As LoftSection()
    ''' <summary>
    ''' Non-null exactly while PreviewAsync is running. Every guard on this field treats it as a
    ''' busy flag.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' Model color as a packed ARGB integer. Only R, G and B reach the brushes.
    ''' </summary>
    Private _color As Integer
    ''' <summary>
    ''' Orbit angles in radians and the camera distance. ModelPreviewNavigation turns them into a
    ''' camera pose around _cameraTarget.
    ''' </summary>
    Private _yaw As Double = -0.7, _pitch As Double = 0.45, _distance As Double = 3.5
    Private _cameraTarget As New Point3D()
    ReadOnly _headlight As New DirectionalLight(Colors.White, New Vector3D(-1, 1, -2))
    ''' <summary>
    ''' Last mouse position while a button-drag orbit is in progress. Nothing means no drag.
    ''' </summary>
    Private _drag As Nullable(Of Point)
    ''' <summary>
    ''' Stays False until construction ends, so InvalidatePreview ignores early events. PreviewAsync
    ''' also clears it briefly while it rewrites the end combos itself.
    ''' </summary>
    Private _initialized As Boolean
    ''' <summary>
    ''' Set when the user closes the window mid-calculation. PreviewAsync then closes the window
    ''' once its work has unwound.
    ''' </summary>
    Private _closeRequested As Boolean

    ''' <summary>
    ''' Rebuilds the guide rows from _guides and the current _profiles. Profile and vertex numbers
    ''' are shown 1-based. For example, a guide from vertex index 4 of the second profile to the
    ''' third profile reads as profile 2 vertex 5 and profile 3.
    ''' </summary>
    Private Sub RefreshGuideList()
        Me._guideList.Items.Clear()
        For i = 0 To Me._guides.Count - 1
            Dim guide = Me._guides(i)
            Dim first = Me._profiles.FirstOrDefault(Function(p) p.SourceIndex = guide.FirstSection)
            Dim second = Me._profiles.FirstOrDefault(Function(p) p.SourceIndex = guide.SecondSection)
            ' A guide can refer to a source that the latest inspection did not return as a
            ' profile. It then shows as a missing row but stays in _guides.
            If first Is Nothing OrElse second Is Nothing Then
                Me._guideList.Items.Add(T("GuideRowMissing", i + 1))
                Continue For
            End If
            ' FindIndex returns -1 when the stored point no longer matches a vertex, so the row
            ' shows vertex 0 in that case.
            Dim firstVertex = Array.FindIndex(first.Vertices, Function(p) SamePoint(p, guide.FirstVertex)) + 1
            Dim secondVertex = Array.FindIndex(second.Vertices, Function(p) SamePoint(p, guide.SecondVertex)) + 1
            Me._guideList.Items.Add(T("GuideRow", i + 1,
                                      Array.IndexOf(Me._profiles, first) + 1, first.Name, firstVertex,
                                      Array.IndexOf(Me._profiles, second) + 1, second.Name, secondVertex))
        Next
        Me.UpdateGuideOverlay()
    End Sub

    ''' <summary>
    ''' Compares squared distance against 1e-12 to avoid a square root, so points within 1e-6 units
    ''' count as equal. Guides store positions rather than indices, and this tolerance is what
    ''' reconnects them to profile vertices.
    ''' </summary>
    Private Shared Function SamePoint(ByVal a As GarmeRen.Point3D, ByVal b As GarmeRen.Point3D) As Boolean
        Dim dx = a.X - b.X, dy = a.Y - b.Y, dz = a.Z - b.Z
        Return dx * dx + dy * dy + dz * dz <= 1.0E-12
    End Function

    ''' <summary>
    ''' Two-click state machine for making a guide. The first click on a profile vertex becomes
    ''' pending, and a second click on an adjacent profile completes the guide. It returns True only
    ''' when a guide was added, which tells the caller to recompute the preview.
    ''' </summary>
    Private Function PickGuideVertex(ByVal sourceIndex As Integer, ByVal position As GarmeRen.Point3D) As Boolean
        If Me._cancellation IsNot Nothing Then Return False
        Dim profile = Me._profiles.FirstOrDefault(Function(p) p.SourceIndex = sourceIndex)
        If profile Is Nothing Then Return False
        ' The position must coincide with an actual vertex of the named profile. The stored
        ' position comes from the profile, not the click.
        Dim vertexIndex = Array.FindIndex(profile.Vertices, Function(p) SamePoint(p, position))
        If vertexIndex < 0 Then Return False
        Dim vertex = New GuideVertex With {.SourceIndex = sourceIndex, .Position = profile.Vertices(vertexIndex), .VertexIndex = vertexIndex}

        If Me._pendingVertex Is Nothing Then
            Me._pendingVertex = vertex
            Me._status.Text = T("GuidePickSecond")
            Me.UpdateGuideOverlay()
            Return False
        End If

        ' A second click on the same profile replaces the pending vertex instead of forming a
        ' guide. The user can change their first choice this way.
        If Me._pendingVertex.SourceIndex = sourceIndex Then
            Me._pendingVertex = vertex
            Me._status.Text = T("GuidePickSecond")
            Me.UpdateGuideOverlay()
            Return False
        End If

        ' Adjacency is measured by loft order. For example, profiles at positions 1 and 2 qualify,
        ' but 0 and 2 do not. On failure the pending vertex is kept, so the user can just click
        ' elsewhere.
        Dim firstProfile = Me._profiles.First(Function(p) p.SourceIndex = Me._pendingVertex.SourceIndex)
        If Math.Abs(Array.IndexOf(Me._profiles, firstProfile) - Array.IndexOf(Me._profiles, profile)) <> 1 Then
            Me._status.Text = T("GuideAdjacent")
            Return False
        End If

        Dim guide = New LoftGuide(Me._pendingVertex.SourceIndex, Me._pendingVertex.Position, sourceIndex, vertex.Position)
        ' In VB AndAlso binds tighter than OrElse, so this tests the same pair in either
        ' direction. A to B duplicates B to A.
        If Me._guides.Any(Function(g)
                              Return g.FirstSection = guide.FirstSection AndAlso g.SecondSection = guide.SecondSection AndAlso
                                     SamePoint(g.FirstVertex, guide.FirstVertex) AndAlso SamePoint(g.SecondVertex, guide.SecondVertex) OrElse
                                     g.FirstSection = guide.SecondSection AndAlso g.SecondSection = guide.FirstSection AndAlso
                                     SamePoint(g.FirstVertex, guide.SecondVertex) AndAlso SamePoint(g.SecondVertex, guide.FirstVertex)
                          End Function) Then
            Me._status.Text = T("GuideDuplicate")
            Me._pendingVertex = Nothing
            Me.UpdateGuideOverlay()
            Return False
        End If

        ' The pending vertex is kept here, so the pick is not lost while the limit message shows.
        If Me._guides.Count >= 512 Then
            Me._status.Text = T("InvalidGuides")
            Return False
        End If
        Me._guides.Add(guide)
        Me._pendingVertex = Nothing
        Me.RefreshGuideList()
        Return True
    End Function

    ''' <summary>
    ''' Applies the same center-and-scale mapping as DrawPreview and projects the result to viewport
    ''' pixels. Depth is the distance along the normalized look direction, used to break ties
    ''' between overlapping vertices. Returns Nothing when ModelPreviewNavigation.Project yields no
    ''' screen point.
    ''' </summary>
    Private Function ProjectGuidePoint(ByVal position As GarmeRen.Point3D) As ProjectedVertex
        Dim point = New Point3D((position.X - Me._previewCenter.X) / Me._previewScale,
                                (position.Y - Me._previewCenter.Y) / Me._previewScale,
                                (position.Z - Me._previewCenter.Z) / Me._previewScale)
        Dim forward = Me._camera.LookDirection
        forward.Normalize()
        Dim depth = Vector3D.DotProduct(point - Me._camera.Position, forward)
        Dim screen = ModelPreviewNavigation.Project(Me._camera, Me._viewport, point)
        If Not screen.HasValue Then Return Nothing
        Return New ProjectedVertex With {.Depth = depth, .Screen = screen.Value}
    End Function

    ''' <summary>
    ''' Finds the vertex nearest the mouse within a 14-pixel radius, compared as squared distance
    ''' against 196. Distances are rounded to two decimals so that exact overlaps, such as shared
    ''' corners of two sections, are settled by the smaller depth, which is closer to the camera.
    ''' </summary>
    Private Function HitGuideVertex(ByVal mouse As Point) As GuideVertex
        Dim candidate = Me._pickVertices.
            Select(Function(p) New With {.Pick = p, .Distance = (p.Screen - mouse).LengthSquared}).
            Where(Function(p) p.Distance <= 14 * 14).
            OrderBy(Function(p) Math.Round(p.Distance, 2)).
            ThenBy(Function(p) p.Pick.Depth).
            FirstOrDefault
        Return candidate?.Pick.Vertex
    End Function

    ''' <summary>
    ''' Refreshes the pick list, the enabled state of the guide and generate buttons, and the
    ''' overlay drawing. Camera moves, resizes, selection changes and picks all call it, because any
    ''' of them can move or restyle what the overlay shows.
    ''' </summary>
    Private Sub UpdateGuideOverlay()
        Me._pickVertices.Clear()
        If Me._drawGuides.IsChecked = True Then
            For Each profile In Me._profiles
                For vertexIndex = 0 To profile.Vertices.Length - 1
                    Dim screen = Me.ProjectGuidePoint(profile.Vertices(vertexIndex))
                    If screen Is Nothing Then Continue For
                    screen.Vertex = New GuideVertex With {
                        .SourceIndex = profile.SourceIndex,
                        .VertexIndex = vertexIndex,
                        .Position = profile.Vertices(vertexIndex)}
                    Me._pickVertices.Add(screen)
                Next
            Next
        End If
        ' The guide buttons must stay disabled while busy, because the background loft is using a
        ' copy of the guides.
        Me._deleteGuide.IsEnabled = Me._cancellation Is Nothing AndAlso Me._guideList.SelectedIndex >= 0
        Me._clearGuides.IsEnabled = Me._cancellation Is Nothing AndAlso Me._guides.Count > 0
        Me._generate.IsEnabled = Me._cancellation Is Nothing AndAlso Me._result IsNot Nothing AndAlso Me._pendingVertex Is Nothing
        ' The delegate reads fields at render time rather than copying them, so each
        ' InvalidateVisual draws the current state. Layers go bottom to top: vertex dots, guides,
        ' pending and hover markers, then the dashed rubber band.
        Me._guideOverlay.Paint = Sub(dc)
                                     Dim outline = New Pen(Brushes.Black, 1)
                                     For Each screen In Me._pickVertices
                                         dc.DrawEllipse(Brushes.White, outline, screen.Screen, 2.5, 2.5)
                                     Next
                                     For guideIndex = 0 To Me._guides.Count - 1
                                         Dim guide = Me._guides(guideIndex)
                                         Dim first = Me.ProjectGuidePoint(guide.FirstVertex)
                                         Dim second = Me.ProjectGuidePoint(guide.SecondVertex)
                                         If first Is Nothing OrElse second Is Nothing Then Continue For
                                         Dim color = If(guideIndex = Me._guideList.SelectedIndex, Brushes.Yellow, Brushes.Lime)
                                         ' Each guide line is drawn twice, a 4-pixel black line
                                         ' under a 2-pixel colored one, so it stays visible on
                                         ' light and dark geometry. The guide selected in the list
                                         ' is yellow and the others are lime.
                                         dc.DrawLine(New Pen(Brushes.Black, 4), first.Screen, second.Screen)
                                         dc.DrawLine(New Pen(color, 2), first.Screen, second.Screen)
                                         dc.DrawEllipse(color, outline, first.Screen, 4, 4)
                                         dc.DrawEllipse(color, outline, second.Screen, 4, 4)
                                     Next
                                     For Each vertex In {Me._pendingVertex, Me._hoverVertex}
                                         If vertex Is Nothing Then Continue For
                                         Dim screen = Me.ProjectGuidePoint(vertex.Position)
                                         If screen Is Nothing Then Continue For
                                         ' The pending vertex is orange and the hover vertex is
                                         ' cyan. If both refer to the same object, the orange
                                         ' marker is drawn last, so it covers the cyan one.
                                         dc.DrawEllipse(If(Object.ReferenceEquals(vertex, Me._pendingVertex), Brushes.Orange, Brushes.Cyan), outline, screen.Screen, 6, 6)
                                     Next
                                     If Me._pendingVertex IsNot Nothing AndAlso Me._hoverVertex IsNot Nothing Then
                                         Dim first = Me.ProjectGuidePoint(Me._pendingVertex.Position)
                                         Dim second = Me.ProjectGuidePoint(Me._hoverVertex.Position)
                                         If first IsNot Nothing AndAlso second IsNot Nothing Then
                                             dc.DrawLine(New Pen(Brushes.Orange, 1.5) With {.DashStyle = DashStyles.Dash}, first.Screen, second.Screen)
                                         End If
                                     End If
                                 End Sub
        Me._guideOverlay.InvalidateVisual()
    End Sub

    ''' <summary>
    ''' Fills the upper-limit combo. The first entry has no Reference and means no clipping. Each
    ''' entry after it carries a surface source and its group object, so a later capture can confirm
    ''' that the group was not replaced.
    ''' </summary>
    Private Sub AddUpperLimit(ByVal panel As Panel)
        Dim choices As New List(Of LithologyModelDialog.UpperLimitChoice)
        choices.Add(New LithologyModelDialog.UpperLimitChoice With {.Name = LithologyModelDialog.T("NoUpperLimit")})
        With choices
            For Each e In SurfaceEnvelopeOperations.Sources(Me._project)
                Dim group = Me._project.GetGroup(e.Tipo, e.GroupIndex)
                .Add(New LithologyModelDialog.UpperLimitChoice With {.Name = group.Name, .Reference = e, .Group = group})
            Next
        End With
        Me._upperLimit.ItemsSource = choices
        Me._upperLimit.SelectedIndex = 0
        AddField(panel, LithologyModelDialog.T("UpperLimit"), Me._upperLimit)
        AddLabel(panel, T("UpperLimitHint"))
        AddHandler Me._upperLimit.SelectionChanged, Sub() Me.InvalidatePreview()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread because it reads the combo selection. It returns Nothing for the
    ''' no-limit entry. It throws ChangedUpperSurface when the captured group is a different object
    ''' from the one listed. ShowError then turns that message into a localized text.
    ''' </summary>
    Private Function ReadUpperSnapshot(ByVal token As CancellationToken) As LithologyModelOperations.UpperLimitSnapshot
        Dim choice = TryCast(Me._upperLimit.SelectedItem, LithologyModelDialog.UpperLimitChoice)
        If Not choice?.Reference.HasValue Then Return Nothing
        Dim snapshot = LithologyModelOperations.CaptureUpperLimit(Me._project, choice.Reference.Value, token)
        If Not Object.ReferenceEquals(snapshot.Group, choice.Group) Then Throw New ArgumentException("ChangedUpperSurface")
        Return snapshot
    End Function

    Public Event ModelGenerated(ByVal index As Integer)

    ''' <summary>
    ''' Every dialog string comes from the SectionLoft localization scope. Exception messages reuse
    ''' the same keys.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("SectionLoft", key, args)
    End Function

    Public Sub New(ByVal project As ProyectoGeom, ByVal sources As GarmeRen.EntityRef(), Optional preferences As SectionLoftPreferences = Nothing)
        Me._project = project
        ' The dialog keeps its own array, so later changes to the caller's array do not alter
        ' which lines are lofted. Repeats are dropped as in SectionLoftOperations.Capture, so
        ' _sources and _snapshot share their indices.
        Me._sources = sources.Distinct().ToArray
        ' When no preferences object is given, a default one built with Nothing supplies the
        ' initial options.
        Me._preferences = If(preferences, New SectionLoftPreferences(Nothing))
        Dim options = Me._preferences.GetOptions()
        Me._color = ModelColors.Read("Model", options.ColorArgb)
        Me.Title = T("Title")
        Me.Width = 1080
        Me.Height = 760
        Me.MinWidth = 850
        Me.MinHeight = 620
        Me.WindowStartupLocation = WindowStartupLocation.CenterOwner
        Me.ShowInTaskbar = False
        Me.Resources("AppBackgroundBrush") = Brushes.White
        Me.Resources("AppForegroundBrush") = Brushes.Black
        Me.SetResourceReference(Control.BackgroundProperty, "AppBackgroundBrush")
        Me.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        Dim root As New Grid With {.Margin = New Thickness(16)}
        ' The left column is fixed at 330 pixels. The unsized second column takes the rest of the
        ' width for the 3D pane.
        root.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(330)})
        root.ColumnDefinitions.Add(New ColumnDefinition)
        Dim controls As New StackPanel With {.Margin = New Thickness(0, 0, 16, 0)}
        Dim viewport As New ScrollViewer With {.Content = controls, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        root.Children.Add(viewport)

        AddLabel(controls, T("Hint"))
        Me._name.Text = If(String.IsNullOrWhiteSpace(options.ModelName), T("DefaultName"), options.ModelName)
        AddField(controls, T("Name"), Me._name)
        AddUpperLimit(controls)
        For Each item In {Me._first, Me._last}
            item.Items.Add(T("Flat"))
            item.Items.Add(T("Curved"))
            item.Items.Add(T("NoClosure"))
            item.SelectedIndex = 0
            item.ToolTip = T("EndHint")
        Next
        ' Combo index mapping used throughout: 0 is flat, 1 is curved, 2 is no closure. A stored
        ' Omit flag takes priority over Curved.
        Me._first.SelectedIndex = If(options.Parameters.First.Omit, 2, If(options.Parameters.First.Curved, 1, 0))
        Me._last.SelectedIndex = If(options.Parameters.Last.Omit, 2, If(options.Parameters.Last.Curved, 1, 0))
        Me._firstLength.Text = options.Parameters.First.Length.ToString(CultureInfo.CurrentCulture)
        Me._lastLength.Text = options.Parameters.Last.Length.ToString(CultureInfo.CurrentCulture)
        Me._firstRound.Text = options.Parameters.First.Roundness.ToString(CultureInfo.CurrentCulture)
        Me._lastRound.Text = options.Parameters.Last.Roundness.ToString(CultureInfo.CurrentCulture)
        Me._steps.Text = options.Parameters.EndSteps.ToString(CultureInfo.CurrentCulture)
        AddField(controls, T("First"), Me._first)
        AddEndFields(controls, Me._firstLength, Me._firstRound)
        AddField(controls, T("Last"), Me._last)
        AddEndFields(controls, Me._lastLength, Me._lastRound)
        AddField(controls, T("Steps"), Me._steps)
        Me._firstRound.ToolTip = T("RoundHint")
        Me._lastRound.ToolTip = T("RoundHint")

        Dim colorContent As New StackPanel With {.Orientation = Orientation.Horizontal}
        colorContent.Children.Add(Me._colorSwatch)
        colorContent.Children.Add(New TextBlock With {.Text = T("Color"), .VerticalAlignment = VerticalAlignment.Center})
        Me._colorButton.Content = colorContent
        Me._colorButton.Margin = New Thickness(0, 6, 0, 6)
        Me._colorButton.Padding = New Thickness(6)
        Me.UpdateColorSwatch()
        controls.Children.Add(Me._colorButton)
        Me._controls.Add(Me._colorButton)

        AddLabel(controls, T("Order"))
        controls.Children.Add(Me._order)
        Dim actions As New WrapPanel()
        For Each item In {Me._preview, Me._generate, Me._close}
            item.Margin = New Thickness(2)
            item.Padding = New Thickness(9, 6, 9, 6)
            actions.Children.Add(item)
        Next
        Me._preview.Content = T("Preview")
        Me._generate.Content = T("Generate")
        Me._close.Content = T("Close")
        ModelingHelpDialog.Attach(Me, actions, "Sections")

        Dim preview As New Grid() With {.Margin = New Thickness(0, 0, 12, 0)}
        preview.RowDefinitions.Add(New RowDefinition)
        preview.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        preview.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        ' The scroll viewer that holds the parameter fields moves into the first row of the
        ' preview grid. Status and action buttons sit under it, all in the left column.
        root.Children.Remove(viewport)
        preview.Children.Add(viewport)
        Grid.SetRow(Me._status, 1)
        preview.Children.Add(Me._status)
        Grid.SetRow(actions, 2)
        preview.Children.Add(actions)
        root.Children.Add(preview)
        Dim pane As New Grid()
        pane.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        pane.RowDefinitions.Add(New RowDefinition)
        pane.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        pane.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        Dim toolbar As New StackPanel()
        toolbar.Children.Add(Me.CreatePreviewToolbar())
        toolbar.Children.Add(Me.CreateGuideToolbar())
        pane.Children.Add(toolbar)
        Dim surface As New Grid()
        surface.Children.Add(Me._viewport)
        surface.Children.Add(Me._guideOverlay)
        Dim preview3D = New Border With {.Background = New SolidColorBrush(Color.FromRgb(32, 38, 48)), .Child = surface}
        ' BindModelPreview receives DrawPreview as its redraw callback. Camera and overlay setup
        ' below assume the viewport already uses _camera.
        Me.BindModelPreview(preview3D, AddressOf Me.DrawPreview)
        Grid.SetRow(preview3D, 1)
        pane.Children.Add(preview3D)
        Dim navigationHint = New TextBlock With {
            .Text = T("GuideNavigation"),
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(6)}
        navigationHint.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        Grid.SetRow(navigationHint, 2)
        pane.Children.Add(navigationHint)
        Grid.SetRow(Me._guideList, 3)
        pane.Children.Add(Me._guideList)
        Grid.SetColumn(pane, 1)
        root.Children.Add(pane)
        Me.Content = root
        Me._viewport.Camera = Me._camera
        Me.UpdateCamera()
        ' In guide mode a left click picks a vertex and never starts an orbit. A new guide
        ' triggers a full recompute, because guides change the loft. Otherwise a left drag orbits,
        ' like the right button.
        AddHandler preview3D.MouseLeftButtonDown, Async Sub(s, e)
                                                      If Me._drawGuides.IsChecked = True Then
                                                          e.Handled = True
                                                          Dim hit = Me.HitGuideVertex(e.GetPosition(Me._viewport))
                                                          If hit IsNot Nothing AndAlso Me.PickGuideVertex(hit.SourceIndex, hit.Position) Then Await Me.PreviewAsync()
                                                          Return
                                                      End If
                                                      Me._drag = e.GetPosition(preview3D)
                                                      preview3D.CaptureMouse()
                                                  End Sub
        AddHandler preview3D.MouseLeftButtonUp, Sub(s, e)
                                                    Me._drag = Nothing
                                                    preview3D.ReleaseMouseCapture()
                                                End Sub
        AddHandler preview3D.MouseRightButtonDown, Sub(s, e)
                                                       Me._drag = e.GetPosition(preview3D)
                                                       preview3D.CaptureMouse()
                                                       e.Handled = True
                                                   End Sub
        AddHandler preview3D.MouseRightButtonUp, Sub(s, e)
                                                     Me._drag = Nothing
                                                     preview3D.ReleaseMouseCapture()
                                                     e.Handled = True
                                                 End Sub
        ' Without a drag, the move only updates the hover marker in guide mode. With a drag, each
        ' pixel of movement turns the orbit by 0.01 radians, and the stored position advances so
        ' the next move uses a fresh delta.
        AddHandler preview3D.MouseMove, Sub(s, e)
                                            If Not Me._drag.HasValue Then
                                                If Me._drawGuides.IsChecked = True Then
                                                    Me._hoverVertex = Me.HitGuideVertex(e.GetPosition(Me._viewport))
                                                    Me.UpdateGuideOverlay()
                                                End If
                                                Return
                                            End If
                                            Dim position = e.GetPosition(preview3D)
                                            ModelPreviewNavigation.Orbit(Me._yaw, Me._pitch, position.X - Me._drag.Value.X, position.Y - Me._drag.Value.Y, 0.01)
                                            Me._drag = position
                                            Me.UpdateCamera()
                                        End Sub
        AddHandler preview3D.MouseWheel, Sub(s, e)
                                             ' Zooms about the point under the cursor. Both the
                                             ' target and the distance are passed by reference and
                                             ' can change.
                                             ModelPreviewNavigation.Zoom(Me._camera, Me._viewport, e.GetPosition(Me._viewport), e.Delta, Me._cameraTarget, Me._distance)
                                             Me.UpdateCamera()
                                             e.Handled = True
                                         End Sub
        AddHandler Me._viewport.SizeChanged, Sub() Me.UpdateGuideOverlay()
        AddHandler Me._preview.Click, Async Sub() Await Me.PreviewAsync()
        AddHandler Me._generate.Click, AddressOf Me.Generate
        AddHandler Me._close.Click, Sub() Me.Close()
        ' A confirmed color is saved under the "Model" key straight away. The scene is redrawn
        ' only when a result mesh exists, since only the mesh uses _color.
        AddHandler Me._colorButton.Click, Sub()
                                              Using dialog As New RMFreeForms.GeometryColorDialog(GeometryColorPicker.IsDark(Me)) With {.Color = System.Drawing.Color.FromArgb(Me._color)}
                                                  If GeometryColorPicker.Show(dialog, Me) <> System.Windows.Forms.DialogResult.OK Then Return
                                                  Me._color = dialog.Color.ToArgb()
                                                  ModelColors.Save("Model", Me._color)
                                                  Me.UpdateColorSwatch()
                                                  If Me._result IsNot Nothing Then Me.DrawPreview()
                                              End Using
                                          End Sub
        For Each item In {Me._firstLength, Me._lastLength, Me._firstRound, Me._lastRound, Me._steps}
            AddHandler item.TextChanged, Sub() Me.InvalidatePreview()
        Next
        For Each item In {Me._first, Me._last}
            AddHandler item.SelectionChanged, Sub() Me.InvalidatePreview()
        Next
        ' While busy, the close is cancelled and the calculation is told to stop. PreviewAsync
        ' calls Close again after _cancellation is cleared, and that second pass reaches
        ' RememberOptions.
        AddHandler Me.Closing, Sub(s, e)
                                   If Me._cancellation IsNot Nothing Then
                                       Me._closeRequested = True
                                       Me._cancellation.Cancel()
                                       e.Cancel = True
                                       Return
                                   End If
                                   Me.RememberOptions()
                               End Sub
        ' Handlers were added with _initialized still False, so the setup assignments above did
        ' not invalidate anything. This call now applies the end-field enable rules and the
        ' initial status.
        Me._initialized = True
        Me.InvalidatePreview()
        AddHandler Me.Loaded, Async Sub() Await Me.PreviewAsync()
    End Sub

    ''' <summary>
    ''' The swatch ignores alpha, and the tooltip shows #RRGGBB. For example, ARGB 0xFF3366CC shows
    ''' as #3366CC.
    ''' </summary>
    Private Sub UpdateColorSwatch()
        Dim c = System.Drawing.Color.FromArgb(Me._color)
        Me._colorSwatch.Background = New SolidColorBrush(Color.FromRgb(c.R, c.G, c.B))
        Me._colorButton.ToolTip = $"#{c.R:X2}{c.G:X2}{c.B:X2}"
    End Sub

    ''' <summary>
    ''' Saves the current name, color and parameters when the dialog closes. Invalid parameters
    ''' raise ArgumentException, which skips saving without a message. File and permission errors
    ''' only set the status text, and the close continues.
    ''' </summary>
    Private Sub RememberOptions()
        Try
            Dim parameters = Me.ReadParameters()
            parameters.Validate()
            Me._preferences.Save(New SectionLoftOptions With {.ColorArgb = Me._color, .ModelName = Me._name.Text.Trim(), .Parameters = parameters})
        Catch ex As ArgumentException
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Me._status.Text = T("SaveFailed")
        End Try
    End Sub

    Private Sub AddLabel(ByVal panel As Panel, ByVal value As String)
        Dim label As New TextBlock With {.Text = value, .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 3)}
        label.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        panel.Children.Add(label)
    End Sub

    ''' <summary>
    ''' Adds a labeled input and registers it in _controls, so that SetBusy disables it during a
    ''' calculation.
    ''' </summary>
    Private Sub AddField(ByVal panel As Panel, ByVal label As String, ByVal control As Control)
        AddLabel(panel, label)
        control.Margin = New Thickness(0, 0, 0, 3)
        control.Padding = New Thickness(4)
        control.Foreground = Brushes.Black
        control.Background = Brushes.White
        panel.Children.Add(control)
        Me._controls.Add(control)
    End Sub

    ''' <summary>
    ''' Places the length and roundness boxes of one end side by side, with widths in a 2:1 ratio.
    ''' </summary>
    Private Sub AddEndFields(ByVal panel As Panel, ByVal length As TextBox, ByVal roundness As TextBox)
        Dim row As New Grid()
        row.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(2, GridUnitType.Star)})
        row.ColumnDefinitions.Add(New ColumnDefinition())

        Dim left As New StackPanel With {.Margin = New Thickness(0, 0, 6, 0)}
        Dim right As New StackPanel()
        AddField(left, T("Length"), length)
        AddField(right, T("Roundness"), roundness)

        Grid.SetColumn(right, 1)
        row.Children.Add(left)
        row.Children.Add(right)
        panel.Children.Add(row)
    End Sub

    ''' <summary>
    ''' Discards any computed result so Generate cannot use parameters that no longer match. Guides
    ''' are kept. Length and roundness are enabled only for a curved end, which is index 1, and
    ''' steps only when at least one end is curved.
    ''' </summary>
    Private Sub InvalidatePreview()
        If Not Me._initialized Then Return
        Me._result = Nothing
        Me._generate.IsEnabled = False
        Me._viewport.Children.Clear()
        Me._order.Items.Clear()
        Me._profiles = Array.Empty(Of LoftProfile)
        Me._pendingVertex = Nothing
        Me._hoverVertex = Nothing
        Me.UpdateGuideOverlay()
        Me._status.Text = T("Changed")
        Me._firstLength.IsEnabled = Me._first.SelectedIndex = 1
        Me._firstRound.IsEnabled = Me._firstLength.IsEnabled
        Me._lastLength.IsEnabled = Me._last.SelectedIndex = 1
        Me._lastRound.IsEnabled = Me._lastLength.IsEnabled
        Me._steps.IsEnabled = Me._firstLength.IsEnabled OrElse Me._lastLength.IsEnabled
    End Sub

    ''' <summary>
    ''' Starts from the saved options, so values not shown in the dialog keep their stored settings.
    ''' Guides are copied into a new list so the background loft is unaffected by later guide edits.
    ''' </summary>
    Private Function ReadParameters() As SectionLoftParameters
        Dim parameters = Me._preferences.GetOptions().Parameters
        parameters.Guides = Me._guides.ToList()
        Dim readLength = Function(box As TextBox) As Double
                             Dim value As Double
                             If Not Double.TryParse(box.Text, NumberStyles.Float, CultureInfo.CurrentCulture, value) OrElse Not IsFinite(value) Then Throw New ArgumentException("InvalidParameters")
                             Return value
                         End Function
        parameters.First.Curved = Me._first.SelectedIndex = 1
        parameters.Last.Curved = Me._last.SelectedIndex = 1
        parameters.First.Omit = Me._first.SelectedIndex = 2
        parameters.Last.Omit = Me._last.SelectedIndex = 2
        Dim previous As Double
        ' Best-effort pass over every box, including disabled ones. A value is taken only if it is
        ' in range: length above 0, roundness 0.25 to 4, steps a whole number from 2 to 32.
        ' Otherwise the stored value stays. For example, steps "8.5" is ignored here.
        If Double.TryParse(Me._firstLength.Text, NumberStyles.Float, CultureInfo.CurrentCulture, previous) AndAlso IsFinite(previous) AndAlso previous > 0 Then parameters.First.Length = previous
        If Double.TryParse(Me._lastLength.Text, NumberStyles.Float, CultureInfo.CurrentCulture, previous) AndAlso IsFinite(previous) AndAlso previous > 0 Then parameters.Last.Length = previous
        If Double.TryParse(Me._firstRound.Text, NumberStyles.Float, CultureInfo.CurrentCulture, previous) AndAlso previous >= 0.25 AndAlso previous <= 4 Then parameters.First.Roundness = previous
        If Double.TryParse(Me._lastRound.Text, NumberStyles.Float, CultureInfo.CurrentCulture, previous) AndAlso previous >= 0.25 AndAlso previous <= 4 Then parameters.Last.Roundness = previous
        If Double.TryParse(Me._steps.Text, NumberStyles.Float, CultureInfo.CurrentCulture, previous) AndAlso previous = Math.Truncate(previous) AndAlso previous >= 2 AndAlso previous <= 32 Then parameters.EndSteps = CInt(previous)
        ' For a curved end, unparsable or non-finite text throws InvalidParameters instead of
        ' being ignored. readLength checks only parsing and finiteness, which is why steps gets
        ' its own range check below.
        If parameters.First.Curved Then
            parameters.First.Length = readLength(Me._firstLength)
            parameters.First.Roundness = readLength(Me._firstRound)
        End If
        If parameters.Last.Curved Then
            parameters.Last.Length = readLength(Me._lastLength)
            parameters.Last.Roundness = readLength(Me._lastRound)
        End If
        If parameters.First.Curved OrElse parameters.Last.Curved Then
            ' NumberStyles.Float accepts exponents, so "1e1" reads as 10 and passes. "40" or "2.5"
            ' throws InvalidParameters.
            Dim value = readLength(Me._steps)
            If value <> Math.Truncate(value) OrElse value < 2 OrElse value > 32 Then Throw New ArgumentException("InvalidParameters")
            parameters.EndSteps = CInt(value)
        End If
        Return parameters
    End Function

    ''' <summary>
    ''' Runs only when a preview result exists and no calculation is active. It re-captures the
    ''' sources and compares each one with the preview snapshot, by name and by segment sequence, so
    ''' a model is never built from lines that changed after the preview.
    ''' </summary>
    Private Sub Generate(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Me._result Is Nothing OrElse Me._cancellation IsNot Nothing Then Return
        Try
            If Me._upperSnapshot IsNot Nothing AndAlso Not Me._upperSnapshot.Matches(Me._project) Then Throw New ArgumentException("ChangedUpperSurface")
            Dim current = SectionLoftOperations.Capture(Me._project, Me._sources)
            For i = 0 To current.Length - 1
                If current(i).Name <> Me._snapshot(i).Name OrElse Not current(i).Segments.SequenceEqual(Me._snapshot(i).Segments) Then Throw New ArgumentException("SourceChanged")
            Next
            ' AddResult returns the index of the new model, which is passed to ModelGenerated
            ' listeners before the window closes. Closing also stores the options.
            Dim modelIndex = SectionLoftOperations.AddResult(Me._project, Me._result, Me._name.Text, Me._color, T("Title"))
            RaiseEvent ModelGenerated(modelIndex)
            Me.Close()
        Catch ex As Exception
            Me.ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Disables or re-enables every registered control. When busy ends, the end-field rules are
    ''' applied again, because the blanket enable would otherwise turn on length fields for flat
    ''' ends. While busy, the close button reads Cancel and its Close call goes through the Closing
    ''' handler.
    ''' </summary>
    Private Sub SetBusy(ByVal busy As Boolean)
        For Each control In Me._controls
            control.IsEnabled = Not busy
        Next
        If Not busy Then
            Me._firstLength.IsEnabled = Me._first.SelectedIndex = 1
            Me._firstRound.IsEnabled = Me._firstLength.IsEnabled
            Me._lastLength.IsEnabled = Me._last.SelectedIndex = 1
            Me._lastRound.IsEnabled = Me._lastLength.IsEnabled
            Me._steps.IsEnabled = Me._firstLength.IsEnabled OrElse Me._lastLength.IsEnabled
        End If
        Me._preview.IsEnabled = Not busy
        Me._generate.IsEnabled = Not busy AndAlso Me._result IsNot Nothing
        Me._close.Content = T(If(busy, "Cancel", "Close"))
        Me.UpdateGuideOverlay()
    End Sub

    ''' <summary>
    ''' Exception messages have the form "key|detail". The key is localized and any detail follows
    ''' after a dash, so "SourceChanged|x" shows the SourceChanged text, then " — x".
    ''' </summary>
    Private Sub ShowError(ByVal ex As Exception)
        Dim parts = ex.Message.Split("|"c)
        Dim message = T(parts(0))
        If parts.Length > 1 Then message &= " — " & parts(1)
        Me._status.Text = message
    End Sub

    ''' <summary>
    ''' The overlay is re-projected after each camera change so the dots follow the rotated or
    ''' zoomed model.
    ''' </summary>
    Private Sub UpdateCamera()
        ModelPreviewNavigation.UpdateCamera(Me._camera, Me._cameraTarget, Me._yaw, Me._pitch, Me._distance, Me._headlight)
        Me.UpdateGuideOverlay()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole scene. It uses the result mesh when one exists, else the profile
    ''' vertices. The bounding box is centered at the origin and divided by its largest extent, so
    ''' the model fits in a unit box. For example, a box from (0,0,0) to (200,100,50) gives center
    ''' (100,50,25) and scale 200.
    ''' </summary>
    Private Sub DrawPreview()
        Me._viewport.Children.Clear()
        Dim scene As New Model3DGroup
        scene.Children.Add(New AmbientLight(Color.FromRgb(110, 110, 110)))
        scene.Children.Add(Me._headlight)
        Dim points = If(Me._result IsNot Nothing,
                        CType(Me._result.Mesh.Vertices, IReadOnlyList(Of GarmeRen.Point3D)),
                        Me._profiles.SelectMany(Function(p) p.Vertices).ToArray())
        ' Before inspection there are no points. The scene is left empty, and the overlay still
        ' updates so stale dots disappear.
        If points.Count = 0 Then
            Me.UpdateGuideOverlay()
            Return
        End If
        Dim minPoint = New GarmeRen.Point3D(points.Min(Function(p) p.X), points.Min(Function(p) p.Y), points.Min(Function(p) p.Z))
        Dim maxPoint = New GarmeRen.Point3D(points.Max(Function(p) p.X), points.Max(Function(p) p.Y), points.Max(Function(p) p.Z))
        Dim center = New GarmeRen.Point3D(minPoint.X + (maxPoint.X - minPoint.X) / 2,
                                                minPoint.Y + (maxPoint.Y - minPoint.Y) / 2,
                                                minPoint.Z + (maxPoint.Z - minPoint.Z) / 2)
        Dim scale = Math.Max(maxPoint.X - minPoint.X, Math.Max(maxPoint.Y - minPoint.Y, maxPoint.Z - minPoint.Z))
        Me._previewCenter = center
        Me._previewScale = scale
        Dim transform = Function(ByVal p As GarmeRen.Point3D) New Point3D((p.X - center.X) / scale,
                                                                                 (p.Y - center.Y) / scale,
                                                                                 (p.Z - center.Z) / scale)
        If Me._result IsNot Nothing AndAlso Me._showMesh.IsChecked = True Then
            ' Wireframe draws each undirected edge once. Sorting the two indices makes the shared
            ' edge of two triangles, such as (3,7) and (7,3), one key in the set.
            If Me._previewMode = PreviewMode.Wireframe Then
                Dim mesh = New MeshGeometry3D
                Dim seen As New HashSet(Of (Integer, Integer))
                For Each triangle In Me._result.Mesh.Triangles
                    Dim edges = {(triangle.V0, triangle.V1), (triangle.V1, triangle.V2), (triangle.V2, triangle.V0)}
                    For Each edge In edges
                        Dim normalized = (Math.Min(edge.Item1, edge.Item2), Math.Max(edge.Item1, edge.Item2))
                        If seen.Add(normalized) Then AppendPreviewLine(mesh, transform(points(normalized.Item1)), transform(points(normalized.Item2)))
                    Next
                Next
                Dim material As New MaterialGroup
                material.Children.Add(New DiffuseMaterial(Me.PreviewBrush("Text")))
                material.Children.Add(New EmissiveMaterial(Me.PreviewBrush("Text")))
                scene.Children.Add(New GeometryModel3D(mesh, material) With {.BackMaterial = material})
            Else
                Dim mesh = New MeshGeometry3D
                ' Smooth mode shares one position per mesh vertex, so the mesh's own triangle
                ' indices apply directly. Flat mode adds positions per triangle below.
                If Me._previewMode = PreviewMode.Smooth Then
                    For Each point In points
                        mesh.Positions.Add(transform(point))
                    Next
                End If
                Dim normals = New Vector3(points.Count - 1) {}
                For Each triangle In Me._result.Mesh.Triangles
                    ' Flat shading gives each triangle three new positions carrying its face
                    ' normal, so neighboring faces do not blend. A degenerate triangle keeps a
                    ' zero normal.
                    If Me._previewMode = PreviewMode.Flat Then
                        Dim firstFaceIndex = mesh.Positions.Count
                        Dim firstFacePoint = transform(points(triangle.V0))
                        Dim secondFacePoint = transform(points(triangle.V1))
                        Dim thirdFacePoint = transform(points(triangle.V2))
                        Dim faceNormal = Vector3D.CrossProduct(secondFacePoint - firstFacePoint, thirdFacePoint - firstFacePoint)
                        If faceNormal.LengthSquared > 0 Then faceNormal.Normalize()
                        For Each facePoint In {firstFacePoint, secondFacePoint, thirdFacePoint}
                            mesh.Positions.Add(facePoint)
                            mesh.Normals.Add(faceNormal)
                            mesh.TriangleIndices.Add(firstFaceIndex)
                            firstFaceIndex += 1
                        Next
                    Else
                        mesh.TriangleIndices.Add(triangle.V0)
                        mesh.TriangleIndices.Add(triangle.V1)
                        mesh.TriangleIndices.Add(triangle.V2)
                        ' Smooth normals add up the corner-weighted normal of every triangle
                        ' meeting at a vertex and normalize the sum afterwards. A vertex whose sum
                        ' is zero falls back to +Z.
                        normals(triangle.V0) += Viewport3DView.CornerWeightedNormal(points(triangle.V0), points(triangle.V1), points(triangle.V2))
                        normals(triangle.V1) += Viewport3DView.CornerWeightedNormal(points(triangle.V1), points(triangle.V2), points(triangle.V0))
                        normals(triangle.V2) += Viewport3DView.CornerWeightedNormal(points(triangle.V2), points(triangle.V0), points(triangle.V1))
                    End If
                Next
                If Me._previewMode = PreviewMode.Smooth Then
                    For Each normal In normals
                        Dim unit = If(normal.LengthSquared() > 0, Vector3.Normalize(normal), Vector3.UnitZ)
                        mesh.Normals.Add(New Vector3D(CDbl(unit.X), CDbl(unit.Y), CDbl(unit.Z)))
                    Next
                End If
                Dim c = System.Drawing.Color.FromArgb(Me._color)
                Dim material = New DiffuseMaterial(New SolidColorBrush(Color.FromRgb(c.R, c.G, c.B)))
                ' The same material on front and back keeps faces visible whichever way their
                ' winding faces the camera.
                scene.Children.Add(New GeometryModel3D(mesh, material) With {.BackMaterial = material})
            End If
        End If

        ' Section lines are drawn even when the mesh is hidden. A group color of 0 falls back to
        ' the project default, and lines of inactive groups get alpha 75 so they look dimmed.
        For profileIndex = 0 To Me._profiles.Length - 1
            Dim section = Me._snapshot(Me._profiles(profileIndex).SourceIndex)
            Dim source = Me._sources(Me._profiles(profileIndex).SourceIndex)
            Dim group = Me._project.Lineas.Groups(source.GroupIndex)
            Dim sourceColor = System.Drawing.Color.FromArgb(If(group.ColorArgb <> 0, group.ColorArgb, Me._project.Lineas.DefaultLineColor))
            Dim lineColor = Color.FromArgb(If(group.Active, sourceColor.A, CByte(75)), sourceColor.R, sourceColor.G, sourceColor.B)
            For Each segment In section.Segments
                AddPreviewLine(scene, transform(segment.StartPoint), transform(segment.EndPoint), lineColor)
            Next
        Next
        Me._viewport.Children.Add(New ModelVisual3D With {.Content = scene})
        Me.UpdateGuideOverlay()
    End Sub

    ''' <summary>
    ''' One radio button per PreviewMode value, in enum order. Labels and tooltips come from the
    ''' keys "View" plus the mode name, and that name plus "Hint". The loop variable is captured per
    ''' iteration, so each button sets its own mode.
    ''' </summary>
    Private Function CreatePreviewToolbar() As FrameworkElement
        Dim toolbar As New WrapPanel With {.Margin = New Thickness(0, 0, 0, 4)}
        For Each mode As PreviewMode In [Enum].GetValues(GetType(PreviewMode))
            Dim button As New RadioButton With {
                .Content = T("View" & mode.ToString()),
                .ToolTip = T("View" & mode.ToString() & "Hint"),
                .GroupName = "SectionLoftPreviewMode",
                .Margin = New Thickness(5),
                .Padding = New Thickness(4),
                .VerticalAlignment = VerticalAlignment.Center,
                .IsChecked = mode = Me._previewMode}
            button.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
            AddHandler button.Checked, Sub()
                                           Me._previewMode = mode
                                           Me.DrawPreview()
                                       End Sub
            toolbar.Children.Add(button)
        Next
        Return toolbar
    End Function

    ''' <summary>
    ''' Each line gets its own model, because the material and color are per line.
    ''' </summary>
    Private Shared Sub AddPreviewLine(ByVal scene As Model3DGroup, ByVal a As Point3D, ByVal b As Point3D, ByVal color As Color)
        Dim mesh = New MeshGeometry3D
        AppendPreviewLine(mesh, a, b)
        Dim material = New EmissiveMaterial(New SolidColorBrush(color))
        scene.Children.Add(New GeometryModel3D(mesh, material) With {.BackMaterial = material})
    End Sub

    ''' <summary>
    ''' Turns a segment into an open square prism with a half-width of 0.0015 in normalized preview
    ''' units, because WPF 3D has no line primitive. Segments shorter than 1e-9 are skipped, since
    ''' they have no direction.
    ''' </summary>
    Private Shared Sub AppendPreviewLine(ByVal mesh As MeshGeometry3D, ByVal a As Point3D, ByVal b As Point3D)
        Dim axis = b - a
        If axis.Length < 0.000000001 Then Return
        axis.Normalize()
        ' The helper vector switches to Y when the axis is within about 26 degrees of Z, so the
        ' cross product cannot become near zero.
        Dim reference = If(Math.Abs(axis.Z) < 0.9, New Vector3D(0, 0, 1), New Vector3D(0, 1, 0))
        Dim radial = Vector3D.CrossProduct(axis, reference)
        radial.Normalize()
        radial = radial * 0.0015
        ' axis is a unit vector perpendicular to radial, so tangent has the same length as radial
        ' and the cross-section is square.
        Dim tangent = Vector3D.CrossProduct(axis, radial)
        Dim index = mesh.Positions.Count
        For Each point In {a, b}
            For Each offset In {radial + tangent, radial - tangent, -radial - tangent, -radial + tangent}
                mesh.Positions.Add(point + offset)
            Next
        Next
        ' Positions 0 to 3 surround a and 4 to 7 surround b. Each side i gives two triangles, (i,
        ' next, next+4) and (i, next+4, i+4). For i=3, next wraps to 0, giving (3,0,4) and
        ' (3,4,7). The ends are left open.
        For i = 0 To 3
            Dim nextIndex = (i + 1) Mod 4
            For Each item In {i, nextIndex, nextIndex + 4, i, nextIndex + 4, i + 4}
                mesh.TriangleIndices.Add(index + item)
            Next
        Next
    End Sub

    Private Class GuideVertex
        Public SourceIndex As Integer
        Public VertexIndex As Integer
        Public Position As GarmeRen.Point3D
    End Class

    Private Class ProjectedVertex
        Public Vertex As GuideVertex
        Public Screen As Point
        Public Depth As Double
    End Class

    ''' <summary>
    ''' Hit testing is off so clicks reach the viewport and its border underneath. Clipping keeps
    ''' markers from drawing outside the preview area.
    ''' </summary>
    Private Class GuideOverlay
        Inherits FrameworkElement

        Public Paint As Action(Of DrawingContext)

        Public Sub New()
            IsHitTestVisible = False
            ClipToBounds = True
        End Sub

        Protected Overrides Sub OnRender(ByVal dc As DrawingContext)
            MyBase.OnRender(dc)
            If Me.Paint IsNot Nothing Then Me.Paint(dc)
        End Sub
    End Class

    ''' <summary>
    ''' Removes the selected guide, or all guides, then recomputes, because guides change the loft.
    ''' The list row index equals the _guides index because RefreshGuideList adds rows in list
    ''' order.
    ''' </summary>
    Private Async Function DeleteGuideAsync(ByVal all As Boolean) As Task
        If Me._cancellation IsNot Nothing Then Return
        If all Then
            If Me._guides.Count = 0 Then Return
            Me._guides.Clear()
        Else
            If Me._guideList.SelectedIndex < 0 Then Return
            Me._guides.RemoveAt(Me._guideList.SelectedIndex)
        End If
        Me._pendingVertex = Nothing
        Me.RefreshGuideList()
        Await Me.PreviewAsync()
    End Function

    ''' <summary>
    ''' Full preview cycle. Parameter or capture errors show at once without entering the busy
    ''' state. Work after that runs on background tasks under one cancellation source, and the
    ''' finally block always restores the idle state.
    ''' </summary>
    Private Async Function PreviewAsync() As Task
        If Me._cancellation IsNot Nothing Then Return

        ' Clearing first removes the previous output, so a failure or cancellation later never
        ' leaves an old mesh that Generate could add.
        Me.InvalidatePreview()
        Dim parameters As SectionLoftParameters
        Try
            parameters = Me.ReadParameters()
            Me._snapshot = SectionLoftOperations.Capture(Me._project, Me._sources)
        Catch ex As Exception
            Me.ShowError(ex)
            Return
        End Try

        ' Held in a local so the finally block disposes this source even after the field is
        ' cleared.
        Dim cancellation = New CancellationTokenSource
        Me._cancellation = cancellation
        Me.SetBusy(True)
        Me._status.Text = T("Calculating")
        Try
            Me._profiles = Await Task.Run(Function() SectionLoft.Inspect(Me._snapshot, cancellation.Token), cancellation.Token)
            ' Guide rows are refreshed against the new profiles before the loft runs, so
            ' references to sources that dropped out show as missing.
            Me.RefreshGuideList()
            For i = 0 To Me._profiles.Length - 1
                Dim c = Me._profiles(i).Center
                Me._order.Items.Add(String.Format(CultureInfo.CurrentCulture, "{0}. {1}  ({2:0.##}, {3:0.##}, {4:0.##})", i + 1, Me._profiles(i).Name, c.X, c.Y, c.Z))
            Next
            ' Drawing the bare profiles now lets the user see the sections, and pick guides, while
            ' the mesh is being computed.
            Me.DrawPreview()
            Dim upperSnapshot = Me.ReadUpperSnapshot(cancellation.Token)
            Me._result = Await Task.Run(Function() SectionLoft.GenerateWithCompatibleClosures(Me._snapshot, parameters, cancellation.Token), cancellation.Token)
            If upperSnapshot IsNot Nothing Then
                Dim upperFaces = Await Task.Run(upperSnapshot.Prepare, cancellation.Token)
                Me._result = Await Task.Run(Function() SectionLoftUpperLimit.Apply(Me._result, upperFaces, cancellation.Token), cancellation.Token)
                ' Checked after the asynchronous clipping, so the result is rejected if the upper
                ' surface changed in the project while it was used.
                If Not upperSnapshot.Matches(Me._project) Then Throw New ArgumentException("ChangedUpperSurface")
            End If
            Me._upperSnapshot = upperSnapshot
            ' A cancel that arrives after the last task finished still ends here, so a result is
            ' never drawn and reported after a cancel.
            cancellation.Token.ThrowIfCancellationRequested()
            Me.DrawPreview()
            Me._status.Text = If(Me._result.IsClosed,
                T("Result", Me._result.Mesh.Triangles.Count, Me._result.Volume),
                T("OpenResult", Me._result.Mesh.Triangles.Count, Me._result.Area))
            ' The loft may drop closures it cannot build. The matching combo is set to no closure
            ' while _initialized is False, so its SelectionChanged does not call InvalidatePreview
            ' and discard the new result. The reason codes map to message keys, and any reason
            ' other than the two named ones counts as an invalid cap.
            If Me._result.OmittedClosures.Count > 0 Then
                Me._initialized = False
                Try
                    For Each omitted In Me._result.OmittedClosures
                        If omitted.First Then Me._first.SelectedIndex = 2 Else Me._last.SelectedIndex = 2
                        Dim reason = If(omitted.Reason = "OpenProfile", "OmittedOpenProfile",
                                                       If(omitted.Reason = "CurvedConcave", "OmittedCurvedContour", "OmittedInvalidCap"))
                        Me._status.Text &= Environment.NewLine &
                                           T("OmittedClosure", T(If(omitted.First, "OmittedFirst", "OmittedLast")), omitted.SectionName, T(reason))
                    Next
                Finally
                    Me._initialized = True
                End Try
            End If
        Catch ex As OperationCanceledException
            Me._result = Nothing
            Me._status.Text = T("Canceled")
        Catch ex As Exception
            ' The scene is redrawn without a mesh, so the profiles stay visible next to the error.
            Me._result = Nothing
            Me.DrawPreview()
            Me.ShowError(ex)
        Finally
            Me._cancellation = Nothing
            cancellation.Dispose()
            Me.SetBusy(False)
            ' Honors a close pressed during the calculation, now that _cancellation is Nothing and
            ' the Closing handler lets it through.
            If Me._closeRequested Then Me.Close()
        End Try
    End Function

    ''' <summary>
    ''' Builds the guide toolbar. _showMesh is not put in _controls, so the mesh can be shown or
    ''' hidden during a calculation.
    ''' </summary>
    Private Function CreateGuideToolbar() As FrameworkElement
        Dim toolbar As New WrapPanel()
        Me._drawGuides.Content = T("DrawGuides")
        Me._showMesh.Content = T("ShowMesh")
        Me._drawGuides.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        Me._showMesh.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        Me._deleteGuide.Content = T("DeleteGuide")
        Me._clearGuides.Content = T("ClearGuides")
        For Each item As Control In {Me._drawGuides, Me._showMesh, Me._deleteGuide, Me._clearGuides}
            toolbar.Children.Add(item)
        Next
        For Each item As Control In {Me._drawGuides, Me._deleteGuide, Me._clearGuides, Me._guideList}
            Me._controls.Add(item)
        Next
        AddHandler Me._drawGuides.Checked, Sub()
                                               Me._status.Text = T("GuidePickFirst")
                                               Me.UpdateGuideOverlay()
                                           End Sub
        ' Turning guide mode off drops the half-made pick and the hover marker, so neither stays
        ' drawn or blocks Generate.
        AddHandler Me._drawGuides.Unchecked, Sub()
                                                 Me._pendingVertex = Nothing
                                                 Me._hoverVertex = Nothing
                                                 Me.UpdateGuideOverlay()
                                             End Sub
        AddHandler Me._showMesh.Checked, Sub() Me.DrawPreview()
        AddHandler Me._showMesh.Unchecked, Sub() Me.DrawPreview()
        AddHandler Me._guideList.SelectionChanged, Sub() Me.UpdateGuideOverlay()
        AddHandler Me._deleteGuide.Click, Async Sub() Await Me.DeleteGuideAsync(False)
        AddHandler Me._clearGuides.Click, Async Sub() Await Me.DeleteGuideAsync(True)
        AddHandler Me._guideList.KeyDown, Async Sub(s, e)
                                              If e.Key <> Key.Delete Then Return
                                              e.Handled = True
                                              Await Me.DeleteGuideAsync(False)
                                          End Sub
        ' PreviewKeyDown tunnels from the window, so Escape cancels a pending pick before the
        ' focused control sees the key. The key is marked handled only when there was a pick to
        ' cancel.
        AddHandler Me.PreviewKeyDown, Sub(s, e)
                                          If e.Key <> Key.Escape OrElse Me._pendingVertex Is Nothing Then Return
                                          Me._pendingVertex = Nothing
                                          Me.UpdateGuideOverlay()
                                          e.Handled = True
                                      End Sub

        Return toolbar
    End Function

    ''' <summary>
    ''' Order of the members sets the order of the toolbar buttons. Smooth is the initial mode of
    ''' _previewMode.
    ''' </summary>
    Private Enum PreviewMode
        Smooth
        Flat
        Wireframe
    End Enum

End Class
