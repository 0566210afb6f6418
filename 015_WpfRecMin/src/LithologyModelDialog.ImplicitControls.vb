Imports System.Globalization
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Media3D = System.Windows.Media.Media3D
Imports GalvaRo.Blocks
Imports GalvaRo.Surfaces
Imports GarmeRen

Partial Public Class LithologyModelDialog
    Inherits ParameterWindow

    ''' <summary>Busca sobre el corte el punto del nuevo control en pantalla.</summary>
    Private Function ControlPlanePoint(mouse As Point) As Point3D?
        If _viewport.ActualWidth <= 0 OrElse _viewport.ActualHeight <= 0 Then Return Nothing
        Dim options = ReadOptions(False)
        Dim axis = If(_cut.SelectedIndex = 0, 2, _cut.SelectedIndex - 1)
        Dim coordinate = If(_cut.SelectedIndex <> 0,
                            If(axis = 1, options.MinY + _position.Value * (options.MaxY - options.MinY),
                               If(axis = 0, options.MinX + _position.Value * (options.MaxX - options.MinX),
                                  options.MinZ + _position.Value * (options.MaxZ - options.MinZ))),
                            ReadControlNumber(_controlCoordinates(2).Text))
        Dim sceneCoordinate = (coordinate -
                               If(axis = 1, _center.Y, If(axis = 0, _center.X, _center.Z))) / _scale
        Dim origin As Media3D.Point3D
        Dim direction As Media3D.Vector3D
        If Not ModelPreviewNavigation.TryRay(_camera, _viewport, mouse, origin, direction) Then Return Nothing
        Dim directionAxis = If(axis = 1, direction.Y, If(axis = 0, direction.X, direction.Z))
        If Math.Abs(directionAxis) < 0.00001 Then Return Nothing
        Dim originAxis = If(axis = 1, origin.Y, If(axis = 0, origin.X, origin.Z))
        Dim distance = (sceneCoordinate - originAxis) / directionAxis
        If distance <= 0 Then Return Nothing
        Dim hit = origin + direction * distance
        Return New Point3D(_center.X + hit.X * _scale,
                           _center.Y + hit.Y * _scale,
                           _center.Z + hit.Z * _scale)
    End Function

    ''' <summary>Crea el control manual del punto pulsado.</summary>
    ''' <returns>Verdadero cuando el clic corresponde a la gestión de controles.</returns>
    Private Function AddImplicitControlAtScreen(mouse As Point) As Boolean
        If Not _implicitMode OrElse _controlAction.SelectedIndex <= 0 OrElse
           _controlAction.SelectedIndex > 3 Then Return False
        Try
            Dim point = ControlPlanePoint(mouse)
            If Not point.HasValue Then
                Localize(_status, TextBlock.TextProperty, "LithologyModel", "ImplicitPlaneEdge")
            Else
                AddImplicitControl(point.Value)
            End If
        Catch ex As ArgumentException
            Localize(_status, TextBlock.TextProperty, "LithologyModel", ex.Message)
        End Try
        Return True
    End Function

    ''' <summary>Pinta las observaciones y los controles manuales.</summary>
    Private Sub DrawImplicitControls()
        If Not _implicitMode Then Return
        Dim automatic = If(_showContacts.IsChecked,
                           _observations.Where(Function(c) c.Source <> "Manual"),
                           Enumerable.Empty(Of ImplicitControl)())
        For Each control In automatic.Concat(_manualControls)
            Dim projected = Project(ToScene(control.Position))
            If Not projected.HasValue Then Continue For

            Dim selected = _controlList.SelectedIndex >= 0 AndAlso _manualControls(_controlList.SelectedIndex) Is control
            Dim pointBrush = If(control.Kind = ImplicitControlKind.Interior, Brushes.LimeGreen,
                                If(control.Kind = ImplicitControlKind.Exterior, Brushes.OrangeRed, Brushes.Yellow))
            Dim radius = If(control.Source = "Manual", 6.0, 3.0)
            Dim marker As New Ellipse With {.Width = radius * 2, .Height = radius * 2, .Fill = pointBrush,
                .Stroke = If(selected, Brushes.White, Brushes.Black), .StrokeThickness = If(selected, 2.5, 1)}
            Canvas.SetLeft(marker, projected.Value.X - radius)
            Canvas.SetTop(marker, projected.Value.Y - radius)
            _overlay.Children.Add(marker)
        Next
    End Sub

    ''' <summary>Devuelve las esquinas del plano de trabajo actual en metros geológicos.</summary>
    Private Function ImplicitControlPlaneCorners() As Point3D()
        Dim options = ReadOptions(False)
        Dim axis = If(_cut.SelectedIndex = 0, 2, _cut.SelectedIndex - 1)
        Dim coordinate = If(_cut.SelectedIndex <> 0,
                            If(axis = 1, options.MinY + _position.Value * (options.MaxY - options.MinY),
                               If(axis = 0, options.MinX + _position.Value * (options.MaxX - options.MinX),
                                  options.MinZ + _position.Value * (options.MaxZ - options.MinZ))),
                            ReadControlNumber(_controlCoordinates(2).Text))
        If axis = 0 Then Return {New Point3D(coordinate, options.MinY, options.MinZ),
            New Point3D(coordinate, options.MaxY, options.MinZ),
            New Point3D(coordinate, options.MaxY, options.MaxZ),
            New Point3D(coordinate, options.MinY, options.MaxZ)}
        If axis = 1 Then Return {New Point3D(options.MinX, coordinate, options.MinZ),
            New Point3D(options.MaxX, coordinate, options.MinZ),
            New Point3D(options.MaxX, coordinate, options.MaxZ),
            New Point3D(options.MinX, coordinate, options.MaxZ)}
        Return {New Point3D(options.MinX, options.MinY, coordinate),
            New Point3D(options.MaxX, options.MinY, coordinate),
            New Point3D(options.MaxX, options.MaxY, coordinate),
            New Point3D(options.MinX, options.MaxY, coordinate)}
    End Function

    ''' <summary>Dibuja el plano en el que caerá el próximo control manual.</summary>
    Private Sub DrawImplicitControlPlaneGuide()
        If Not _implicitMode OrElse _controlAction.SelectedIndex <= 0 OrElse
           _controlAction.SelectedIndex > 3 OrElse _updating Then Return
        Try
            Dim corners = ImplicitControlPlaneCorners()
            Dim screen = corners.Select(Function(p) Project(ToScene(p))).ToArray()
            If screen.Any(Function(p) Not p.HasValue) Then Return
            Dim drawLine = Sub(points As IEnumerable(Of Point), outline As Boolean)
                               Dim values = points.ToArray()
                               _overlay.Children.Add(New Polyline With {
                                   .Points = New PointCollection(values),
                                   .Stroke = Brushes.Black,
                                   .StrokeThickness = If(outline, 5, 2.5),
                                   .Opacity = 0.8})
                               _overlay.Children.Add(New Polyline With {
                                   .Points = New PointCollection(values),
                                   .Stroke = Brushes.DeepSkyBlue,
                                   .StrokeThickness = If(outline, 2.5, 1),
                                   .Opacity = If(outline, 1, 0.75)})
                           End Sub
            drawLine(screen.Select(Function(p) p.Value).Concat({screen(0).Value}), True)
            Dim screenAt = Function(a As Integer, b As Integer, amount As Double) As Point?
                               Return Project(ToScene(New Point3D(
                                   corners(a).X + (corners(b).X - corners(a).X) * amount,
                                   corners(a).Y + (corners(b).Y - corners(a).Y) * amount,
                                   corners(a).Z + (corners(b).Z - corners(a).Z) * amount)))
                           End Function
            For i = 1 To 4
                For Each grid As (Integer, Integer, Integer, Integer) In {(0, 1, 3, 2), (0, 3, 1, 2)}
                    Dim first = screenAt(grid.Item1, grid.Item2, i / 5.0)
                    Dim second = screenAt(grid.Item3, grid.Item4, i / 5.0)
                    If first.HasValue AndAlso second.HasValue Then drawLine({first.Value, second.Value}, False)
                Next
            Next
            Dim axis = If(_cut.SelectedIndex = 0, 2, _cut.SelectedIndex - 1)
            Dim coordinate = If(axis = 1, corners(0).Y, If(axis = 0, corners(0).X, corners(0).Z))
            Dim position = New TextBlock With {.Foreground = Brushes.White, .Margin = New Thickness(6, 3, 6, 3)}
            Localize(position, TextBlock.TextProperty, "LithologyModel", "ImplicitPlacementPlane",
                     New String() {"X", "Y", "Z"}(axis), coordinate)
            Dim label As New Border With {
                .Background = New SolidColorBrush(Color.FromArgb(225, 10, 20, 30)),
                .BorderBrush = Brushes.DeepSkyBlue,
                .BorderThickness = New Thickness(1),
                .Child = position}
            Canvas.SetLeft(label, 8)
            Canvas.SetTop(label, 8)
            _overlay.Children.Add(label)
        Catch ex As ArgumentException
        End Try
    End Sub

    ''' <summary>Muestra la geometría actual recortada por el plano pedido.</summary>
    Private Sub DrawImplicitBody(scene As Media3D.Model3DGroup, cutAxis As Integer, coordinate As Double)
        If _implicitResult IsNot Nothing AndAlso _implicitResult.Mesh.Triangles.Any() Then
            Dim mesh As New Media3D.MeshGeometry3D()
            Dim indices As New Dictionary(Of Point3D, Integer)()
            Dim index = Function(point As Point3D) As Integer
                            Dim found As Integer
                            If indices.TryGetValue(point, found) Then Return found
                            found = mesh.Positions.Count
                            indices.Add(point, found)
                            mesh.Positions.Add(ToScene(point))
                            Return found
                        End Function
            Dim vertices = _implicitResult.Mesh.Vertices
            For Each triangle In _implicitResult.Mesh.Triangles
                Dim points As New List(Of Point3D) From {
                    vertices(triangle.A), vertices(triangle.B), vertices(triangle.C)}
                If cutAxis >= 0 Then
                    ' Una porción cortada no debe revelar el resto una vuelta de cámara.
                    Dim clipped As New List(Of Point3D)
                    Dim previous = points.Last()
                    Dim axisError As Func(Of Point3D, Double) =
                        Function(p) If(cutAxis = 1, p.Y, If(cutAxis = 0, p.X, p.Z)) - coordinate
                    Dim previousError As Double = axisError(previous)
                    For Each point In points
                        Dim error0 = axisError(point)
                        If (error0 <= 0) <> (previousError <= 0) Then
                            Dim amount = previousError / (previousError - error0)
                            clipped.Add(New Point3D(previous.X + amount * (point.X - previous.X),
                                                    previous.Y + amount * (point.Y - previous.Y),
                                                    previous.Z + amount * (point.Z - previous.Z)))
                        End If
                        If error0 <= 0 Then clipped.Add(point)
                        previous = point
                        previousError = error0
                    Next
                    points = clipped
                End If
                For i = 1 To points.Count - 2
                    mesh.TriangleIndices.Add(index(points(0)))
                    mesh.TriangleIndices.Add(index(points(i)))
                    mesh.TriangleIndices.Add(index(points(i + 1)))
                Next
            Next
            Dim normals(mesh.Positions.Count - 1) As Media3D.Vector3D
            For i = 0 To mesh.TriangleIndices.Count - 1 Step 3
                Dim a0 = mesh.TriangleIndices(i)
                Dim a1 = mesh.TriangleIndices(i + 1)
                Dim a2 = mesh.TriangleIndices(i + 2)
                Dim n = Media3D.Vector3D.CrossProduct(
                    mesh.Positions(a1) - mesh.Positions(a0),
                    mesh.Positions(a2) - mesh.Positions(a0))
                normals(a0) += n
                normals(a1) += n
                normals(a2) += n
            Next
            For Each n In normals
                If n.Length > 0 Then n.Normalize()
                mesh.Normals.Add(n)
            Next
            Dim firstTriangle = _implicitResult.Mesh.Triangles(0)

            Dim categoryColor = ColorOf(firstTriangle.ColorArgb)
            Dim body = New Media3D.GeometryModel3D(mesh, New Media3D.DiffuseMaterial(
                New SolidColorBrush(Color.FromArgb(190, categoryColor.R, categoryColor.G, categoryColor.B))))
            body.BackMaterial = body.Material
            scene.Children.Add(body)
        End If

        If _controlAction.SelectedIndex > 0 AndAlso _controlAction.SelectedIndex <= 3 Then
            ' El plano del control nuevo es una ayuda de referencia, no un dato geológico.
            Try
                Dim corners = ImplicitControlPlaneCorners()
                Dim plane = New Media3D.MeshGeometry3D()
                For Each corner In corners
                    plane.Positions.Add(ToScene(corner))
                Next
                For Each index In {0, 1, 2, 0, 2, 3}
                    plane.TriangleIndices.Add(index)
                Next
                Dim planeModel = New Media3D.GeometryModel3D(
                    plane, New Media3D.EmissiveMaterial(New SolidColorBrush(Color.FromArgb(65, 80, 200, 255))))
                planeModel.BackMaterial = planeModel.Material
                scene.Children.Add(planeModel)
            Catch ex As ArgumentException
            End Try
        End If
    End Sub

    ''' <summary>Lee la última categoría recordada para el campo actual.</summary>
    Private Function RememberedImplicitCategory() As CheckBox
        If Not _updating OrElse Not _implicitMode Then Return Nothing
        If _linkMemory Is Nothing Then _linkMemory = _preferences.ReadIntervalLinks()
        Return _categories.Children.OfType(Of CheckBox)().
            FirstOrDefault(Function(c)
                               Return String.Equals(FieldName() & vbNullChar & CStr(c.Tag),
                                   _linkMemory.LastCategoryKey, StringComparison.OrdinalIgnoreCase)
                           End Function)
    End Function

    ''' <summary>La identidad completa del sondeo incluye su nombre y su posición.</summary>
    Private Shared Function LinkHoleIdentity(hole As Sondeo) As String
        Return JsonSerializer.Serialize(New With {hole.Id, hole.Nombre, hole.X0, hole.Y0, hole.Z0})
    End Function

    Private Function LinkHole(segment As LithologySegment) As Sondeo
        Dim index As Integer
        If segment Is Nothing OrElse
           Not Integer.TryParse(
               segment.BoreholeKey, NumberStyles.None, CultureInfo.InvariantCulture, index) OrElse
           index < 0 OrElse index >= _project.Sondeos.Sondeos.Count Then Return Nothing
        Return _project.Sondeos.Sondeos(index)
    End Function

    Private Function RememberLink(key As String, link As ImplicitIntervalLink) As RememberedImplicitLink
        Dim first = LinkHole(link.First)
        Dim second = LinkHole(link.Second)
        If first Is Nothing OrElse second Is Nothing Then Return Nothing
        Return New RememberedImplicitLink With {.CategoryKey = key,
                                                .FirstHole = LinkHoleIdentity(first),
                                                .SecondHole = LinkHoleIdentity(second),
                                                .Link = link}
    End Function

End Class
