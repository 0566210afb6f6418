' Draws WPF overlays above the 3D viewport for the section tool and the drillhole interval mark,
' adds right-click menu entries for the drillhole or block under the cursor, and styles drillhole
' name billboards. Each overlay method clears its canvas and redraws from current state, such as
' the section step, endpoints, width and snap, or the project's interval mark. Because the shapes
' sit in screen coordinates, these methods have to run again whenever the camera or that state
' changes. Projection helpers supply screen positions, and non-finite results are treated as
' unplaceable and skipped. Label colours follow the viewport background, and
' RefreshSondeoNameColors3D pushes them onto existing label models.
Imports System.Numerics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports HelixToolkit.SharpDX
Imports MelviLor
Imports GarmeRen
Imports RMFreeCore.Configuration
Imports Color4 = HelixToolkit.Maths.Color4

Partial Public Class Viewport3DView
    Inherits UserControl

    Private Sub UpdateSectionPreview3D()
        If sectionOverlay3D Is Nothing Then Return
        ' The canvas is cleared before the drawing check, so leaving section mode removes the old
        ' preview on the next call.
        sectionOverlay3D.Children.Clear()
        If Not IsDrawingSection3D Then Return

        ' A background whose R+G+B sum is below 380 counts as dark and gets bright cyan ink. For
        ' example, black (0) gets Cyan and white (765) gets DarkCyan.
        Dim ink As SolidColorBrush = If(CInt(viewport.BackgroundColor.R) + CInt(viewport.BackgroundColor.G) + CInt(viewport.BackgroundColor.B) < 380, Brushes.Cyan, Brushes.DarkCyan)
        ' The axis, band and A/B labels are drawn in every step except AxisReady, while the snap
        ' marker below is drawn in all steps.
        If _section3DStep <> SectionStep3D.AxisReady Then
            Dim startScreen = SectionProjection3D(_section3DStart)
            Dim endScreen = SectionProjection3D(_section3DEnd)
            ' If either endpoint projects to a non-finite X, the method returns here, so the snap
            ' marker is not drawn either.
            If Not IsFinite(startScreen.X) OrElse Not IsFinite(endScreen.X) Then Return
            ' The width band appears only once the step has reached WidthReady and the width is
            ' above a tiny epsilon, so a zero-width band is never drawn.
            If _section3DStep >= SectionStep3D.WidthReady AndAlso _section3DWidth > 0.0000001 Then
                ' The corners of frame -1 are projected to the screen, and the polygon is added
                ' only when every corner comes back finite.
                Dim corners = SectionFrame3D(-1).Rectangle.Select(
                    Function(p) SectionProjection3D(p)).ToArray()
                If corners.All(Function(p) IsFinite(p.X) AndAlso IsFinite(p.Y)) Then
                    sectionOverlay3D.Children.Add(New Polygon With {
                        .Points = New PointCollection(corners),
                        .Stroke = ink,
                        .StrokeThickness = 1,
                        .StrokeDashArray = New DoubleCollection({5.0, 3.0}),
                        .Fill = New SolidColorBrush(Color.FromArgb(35, 0, 180, 200))})
                End If
                ' The label shows twice the stored width; a value of 2.5 reads "5.00" with N2
                ' formatting. It is offset 8 px right and below the on-screen midpoint of A–B.
                AddSectionText3D(RMFreeCore.Localization.LocalizationService.T("Sections", "WidthLabel",
                                     (2.0 * _section3DWidth).ToString("N2")),
                                 (startScreen.X + endScreen.X) / 2 + 8, (startScreen.Y + endScreen.Y) / 2 + 8, ink)
            End If
            sectionOverlay3D.Children.Add(New Line With {
                .X1 = startScreen.X, .Y1 = startScreen.Y, .X2 = endScreen.X, .Y2 = endScreen.Y,
                .Stroke = ink, .StrokeThickness = 2})
            ' The endpoint letters sit 6 px right of and 20 px above their endpoints.
            AddSectionText3D("A", startScreen.X + 6, startScreen.Y - 20, ink)
            AddSectionText3D("B", endScreen.X + 6, endScreen.Y - 20, ink)
        End If
        If _section3DSnap IsNot Nothing AndAlso _section3DSnap.IsValid Then
            Dim snapScreen = SectionProjection3D(_section3DSnap.WorldPoint)
            If IsFinite(snapScreen.X) Then
                ' The 14 px circle is centred on the snapped point by shifting it back by half its
                ' size (7 px).
                Dim marker = New Ellipse With {.Width = 14, .Height = 14,
                                               .Stroke = Brushes.Orange, .StrokeThickness = 2}
                Canvas.SetLeft(marker, snapScreen.X - 7)
                Canvas.SetTop(marker, snapScreen.Y - 7)
                sectionOverlay3D.Children.Add(marker)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Places a text label at canvas coordinates x,y, which become its top-left corner. It relies
    ''' on sectionOverlay3D existing, which UpdateSectionPreview3D checks before calling it.
    ''' </summary>
    Private Sub AddSectionText3D(text As String, x As Double, y As Double, ink As Brush)
        Dim label = New TextBlock With {.Text = text, .Foreground = ink, .FontSize = 13}
        Canvas.SetLeft(label, x)
        Canvas.SetTop(label, y)
        sectionOverlay3D.Children.Add(label)
    End Sub

    ' Projects drillhole information endpoints only when they lie in front of the camera.
    Private Function ProjectSondeoInformationEndpoint(point As Point3D) As System.Drawing.PointF
        Dim camera = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
        If camera Is Nothing Then Return New System.Drawing.PointF(Single.NaN, Single.NaN)

        ' The point is shifted by _center before the camera position is subtracted, so the test
        ' works in the same centred space as the camera.
        Dim toPoint As New Media3D.Vector3D(
            point.X - _center.X - camera.Position.X,
            point.Y - _center.Y - camera.Position.Y,
            point.Z - _center.Z - camera.Position.Z)
        ' A non-positive dot product with the look direction means the point lies on or behind the
        ' camera plane. In that case NaN coordinates are returned instead of a mirrored screen
        ' position.
        If Media3D.Vector3D.DotProduct(toPoint, camera.LookDirection) <= 0 Then Return New System.Drawing.PointF(Single.NaN, Single.NaN)
        Dim screen = WorldToScreen3D(point)
        Return New System.Drawing.PointF(CSng(screen.X), CSng(screen.Y))
    End Function

    ' Adds the information menu of the drillhole nearest to the mouse.
    Private Sub AddSondeoInformationMenu3D(menu As ContextMenu, mouse As Point)
        ' The endpoint projection is passed as the callback, so endpoints behind the camera reach
        ' the hit test as NaN. When no drillhole is found, the menu is left unchanged.
        Dim sondeo = SondeoInformationHitTest.FindNearest(
            _proyecto.Sondeos,
            New System.Drawing.PointF(CSng(mouse.X), CSng(mouse.Y)),
            AddressOf ProjectSondeoInformationEndpoint,
            10)
        If sondeo Is Nothing Then Return
        menu.Items.Add(New Separator())
        menu.Items.Add(CreateSondeoInformationItem3D(sondeo))
    End Sub

    ''' <summary>The block under the cursor, the one nearest the viewer, offers its sections window (as in the 2D view).</summary>
    Private Sub AddBlockSectionsMenu3D(menu As ContextMenu, mouse As Point)
        Dim camera = TryCast(viewport.Camera, HelixToolkit.Wpf.SharpDX.ProjectionCamera)
        If camera Is Nothing Then Return
        Dim direction = camera.LookDirection
        ' The depth function captures the look direction read at this moment, and
        ' BlockSectionHitTest uses it with EditProjection3D to pick among the blocks under the
        ' cursor.
        Dim block = BlockSectionHitTest.FindNearest(_proyecto, New System.Drawing.PointF(CSng(mouse.X), CSng(mouse.Y)), AddressOf EditProjection3D,
                                                    Function(p As Point3D) ScreenDepth(p, direction, False))
        If Not block.HasValue Then Return
        Dim anchor = block.Value
        ' This uses the same R+G+B < 380 darkness rule as the section ink. The result is passed to
        ' the sections window.
        Dim dark = CInt(viewport.BackgroundColor.R) + CInt(viewport.BackgroundColor.G) + CInt(viewport.BackgroundColor.B) < 380
        Dim item As New MenuItem() With {.Header = BlockSectionsWindow.T("BlockSections")}
        ' The handler captures the anchor and the darkness flag from menu-build time. The owner
        ' handle comes from the window hosting this control.
        AddHandler item.Click, Sub() _proyecto.ShowBlockSections(New System.Windows.Interop.WindowInteropHelper(Window.GetWindow(Me)).Handle, anchor, dark)
        menu.Items.Add(New Separator())
        menu.Items.Add(item)
    End Sub

    ''' <summary>
    ''' Builds one submenu per drillhole. Its header has each underscore doubled, because WPF treats
    ''' a single underscore in a header as an access-key marker.
    ''' </summary>
    Private Function CreateSondeoInformationItem3D(sondeo As Sondeo) As MenuItem
        Dim group = _proyecto.Sondeos.Groups(sondeo.GroupIndex)
        Dim item As New MenuItem() With {
            .Header = sondeo.Nombre.Replace("_", "__")
        }
        ' The action is the opposite of the current state, captured once. Both the header text and
        ' the click handler use this snapshot.
        Dim activate = Not sondeo.Active
        Dim activityText = SondeoInformationWindow.T(If(activate, "ActivateDrillhole", "DeactivateDrillhole"))
        Dim activityItem As New MenuItem() With {
            .Header = activityText,
            .Name = "sondeoActivity"
        }
        AddHandler activityItem.Click, Sub() UnitActivityOperations.SetSondeoActive(_proyecto, sondeo, activate, activityText)
        item.Items.Add(activityItem)
        item.Items.Add(New Separator())
        Dim itemWithSource As MenuItem
        ' Only this first entry calls CanRead. Each later entry copies IsEnabled from the previous
        ' one, so all five entries share one result and all show the NoSource tooltip when it is
        ' false.
        itemWithSource = New MenuItem() With {.Header = SondeoInformationWindow.T("ViewLithology"),
                                              .IsEnabled = SondeoInformationWindow.CanRead(sondeo, group)}
        If Not itemWithSource.IsEnabled Then itemWithSource.ToolTip = SondeoInformationWindow.T("NoSource")
        AddHandler itemWithSource.Click,
            Sub(sender, e) SondeoInformationWindow.ShowLithology(sondeo, group, New System.Windows.Interop.WindowInteropHelper(Window.GetWindow(Me)).Handle, _proyecto)
        item.Items.Add(itemWithSource)
        ' Inside the With initializer, itemWithSource still refers to the previous item, because
        ' the new object is assigned only after the initializer has run.
        itemWithSource = New MenuItem() With {.Header = SondeoInformationWindow.T("ViewAssays"),
                                              .IsEnabled = itemWithSource.IsEnabled}
        If Not itemWithSource.IsEnabled Then itemWithSource.ToolTip = SondeoInformationWindow.T("NoSource")
        AddHandler itemWithSource.Click,
            Sub(sender, e) SondeoInformationWindow.ShowSamples(sondeo, group, New System.Windows.Interop.WindowInteropHelper(Window.GetWindow(Me)).Handle, _proyecto)
        item.Items.Add(itemWithSource)
        itemWithSource = New MenuItem() With {.Header = SondeoInformationWindow.T("ViewZones"),
                                              .IsEnabled = itemWithSource.IsEnabled}
        If Not itemWithSource.IsEnabled Then itemWithSource.ToolTip = SondeoInformationWindow.T("NoSource")
        AddHandler itemWithSource.Click,
            Sub(sender, e) SondeoInformationWindow.ShowZones(sondeo, group, New System.Windows.Interop.WindowInteropHelper(Window.GetWindow(Me)).Handle, _proyecto)
        item.Items.Add(itemWithSource)
        itemWithSource = New MenuItem() With {.Header = SondeoInformationWindow.T("ViewCollar"),
                                              .IsEnabled = itemWithSource.IsEnabled}
        If Not itemWithSource.IsEnabled Then itemWithSource.ToolTip = SondeoInformationWindow.T("NoSource")
        AddHandler itemWithSource.Click,
            Sub(sender, e) SondeoInformationWindow.ShowSituation(sondeo, group, New System.Windows.Interop.WindowInteropHelper(Window.GetWindow(Me)).Handle, _proyecto)
        item.Items.Add(itemWithSource)
        itemWithSource = New MenuItem() With {.Header = SondeoInformationWindow.T("ViewCombined"),
                                              .IsEnabled = itemWithSource.IsEnabled}
        If Not itemWithSource.IsEnabled Then itemWithSource.ToolTip = SondeoInformationWindow.T("NoSource")
        AddHandler itemWithSource.Click,
            Sub(sender, e) SondeoInformationWindow.ShowCombined(sondeo, group, New System.Windows.Interop.WindowInteropHelper(Window.GetWindow(Me)).Handle, _proyecto)
        item.Items.Add(itemWithSource)
        Return item
    End Function

    ''' <summary>
    ''' Redraws the interval mark from scratch, one screen segment per pair of consecutive path
    ''' vertices. A segment is skipped when either of its vertices fails to project.
    ''' </summary>
    Private Sub UpdateSondeoIntervalMark3D()
        If sondeoIntervalOverlay Is Nothing Then Return
        sondeoIntervalOverlay.Children.Clear()
        If _proyecto Is Nothing OrElse Not _proyecto.IsSondeoIntervalMarkVisible() Then Return
        For Each section In _proyecto.SondeoIntervalMark.Paths
            For segmentIndex = 1 To section.Count - 1
                Dim startPoint As Point
                Dim endPoint As Point
                If Not ProjectBenched3DVertex(section(segmentIndex - 1), startPoint) OrElse
                   Not ProjectBenched3DVertex(section(segmentIndex), endPoint) Then Continue For
                ' Each segment is drawn twice: first an 8 px black line, then a 4 px yellow line
                ' over it. Since later children paint on top, the result is a yellow stroke with a
                ' black outline.
                For Each ink As SolidColorBrush In {Brushes.Black, Brushes.Yellow}
                    sondeoIntervalOverlay.Children.Add(New Line With {
                        .X1 = startPoint.X, .Y1 = startPoint.Y, .X2 = endPoint.X, .Y2 = endPoint.Y,
                        .Stroke = ink, .StrokeThickness = If(ink Is Brushes.Black, 8, 4),
                        .StrokeStartLineCap = PenLineCap.Round, .StrokeEndLineCap = PenLineCap.Round})
                Next
            Next
            ' Markers go on the first and last vertices of each path. A path with one vertex draws
            ' no segments and places both markers on that same point.
            For Each vertex In {section(0), section(section.Count - 1)}
                Dim point As Point
                If Not ProjectBenched3DVertex(vertex, point) Then Continue For
                Dim marker = New Ellipse With {.Width = 12, .Height = 12, .Fill = Brushes.Yellow,
                                               .Stroke = Brushes.Black, .StrokeThickness = 2}
                Canvas.SetLeft(marker, point.X - 6)
                Canvas.SetTop(marker, point.Y - 6)
                sondeoIntervalOverlay.Children.Add(marker)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Converts the style's point size to pixels at 96/72 and rounds it for the glyph size. Scale
    ''' then restores the fraction: 10 pt is 13.33 px, rounded to 13, with a scale of about 1.026.
    ''' </summary>
    Friend Shared Function CreateSondeoLabel3D(text As String, origin As Vector3) As TextInfoExt
        Dim style = SondeoNameStyle.Current
        Dim fontPixels = CInt(style.SondeoNameFontSize * 96.0 / 72.0)
        Return New TextInfoExt() With {
            .Text = text,
            .Origin = origin,
            .FontFamily = style.SondeoNameFontFamily,
            .Size = fontPixels,
            .FontWeight = If(style.SondeoNameBold, SharpDX.DirectWrite.FontWeight.Bold,
                                                  SharpDX.DirectWrite.FontWeight.Normal),
            .FontStyle = If(style.SondeoNameItalic, SharpDX.DirectWrite.FontStyle.Italic,
                                                      SharpDX.DirectWrite.FontStyle.Normal),
            .Scale = CSng(style.SondeoNameFontSize * 96.0 / 72.0 / fontPixels)
        }
    End Function

    ''' <summary>
    ''' Each background channel is converted from sRGB to linear light, and the results are combined
    ''' into relative luminance. Below 0.179 the ink is white, otherwise black. For example, grey
    ''' 128 gives about 0.216, so the ink is black.
    ''' </summary>
    Private Function SondeoNameColor3D(alpha As Single) As Color4
        Dim background = viewport.BackgroundColor
        Dim toLinear = Function(channel As Byte)
                           Dim value = CDbl(channel) / 255.0
                           Return If(value <= 0.04045,
                                     value / 12.92,
                                     Math.Pow((value + 0.055) / 1.055, 2.4))
                       End Function
        Dim luminance = 0.2126 * toLinear(background.R) +
                        0.7152 * toLinear(background.G) +
                        0.0722 * toLinear(background.B)
        Dim ink As Single = If(luminance < 0.179, 1.0F, 0.0F)
        Return New Color4(ink, ink, ink, alpha)
    End Function

    ''' <summary>
    ''' The background is the inverse grey of the ink's red channel at 65% of the ink's alpha. White
    ''' ink at alpha 1 therefore gets black at 0.65.
    ''' </summary>
    Private Function SondeoNameBackground3D(ink As Color4) As Color4
        Dim shade As Single = 1.0F - ink.Red
        Return New Color4(shade, shade, shade, ink.Alpha * 0.65F)
    End Function

    ''' <summary>
    ''' Only models keyed as drillhole entities whose SubKey starts with "labels" are updated. Each
    ''' item keeps its own alpha while its RGB switches to the current ink.
    ''' </summary>
    Private Sub RefreshSondeoNameColors3D()
        Dim ink = SondeoNameColor3D(1.0F)
        For Each model In _modelsByKey
            If model.Key.Tipo <> TipoEntidad.Sondeo OrElse
               Not model.Key.SubKey.StartsWith("labels", StringComparison.Ordinal) Then Continue For
            For Each text As HelixToolkit.Wpf.SharpDX.BillboardTextModel3D In model.Value.OfType(Of HelixToolkit.Wpf.SharpDX.BillboardTextModel3D)()
                ' When the Tag holds the TextInfoExt array, the items are recoloured and rebuilt
                ' into a bitmap billboard with the 4096 by 4096 arguments.
                Dim textItems = TryCast(text.Tag, TextInfoExt())
                If textItems IsNot Nothing Then
                    For Each item In textItems
                        item.Foreground = New Color4(ink.Red, ink.Green, ink.Blue, item.Foreground.Alpha)
                        item.Background = SondeoNameBackground3D(item.Foreground)
                    Next
                    text.Geometry = BitmapExtensions.ToBillboardImage3D(textItems, viewport.EffectsManager,
                                                                        4096, 4096, False)
                    ' This skips the plain-text path below for models already handled through
                    ' their Tag.
                    Continue For
                End If
                Dim fallback = TryCast(text.Geometry, HelixToolkit.SharpDX.BillboardText3D)
                If fallback Is Nothing Then Continue For
                ' For plain billboard text, the recoloured items are moved into a fresh
                ' BillboardText3D, which replaces the model's previous geometry.
                Dim updated As New HelixToolkit.SharpDX.BillboardText3D()
                For Each item In fallback.TextInfo
                    item.Foreground = New Color4(ink.Red, ink.Green, ink.Blue, item.Foreground.Alpha)
                    item.Background = SondeoNameBackground3D(item.Foreground)
                    updated.TextInfo.Add(item)
                Next
                text.Geometry = updated
            Next
        Next
    End Sub

End Class
