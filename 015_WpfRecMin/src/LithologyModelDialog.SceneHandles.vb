' Draws the 2D overlay for the 3D preview: three elliptical rings, one for each principal plane of
' the search ellipsoid, and labelled handles at the axis tips. Ring screen points and handle
' screen points are stored in fields for the rest of the class to use. It also builds box and
' square-rod meshes with emissive material, and sets up the implicit sampling choices that switch
' inputs on and off. Chosen sampling settings are saved as preferences, with typed sizes merged
' with stored ones.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports System.Windows.Shapes
Imports RMFreeCore.Localization

Partial Public Class LithologyModelDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Rebuilds the overlay from scratch on every call, so old rings, handles and captions never
    ''' build up. The implicit guides are drawn before the ellipsoid.
    ''' </summary>
    Private Sub DrawHandles()
        _overlay.Children.Clear()
        _ringPaths.Clear()
        ' There is one slot per axis A, B and C. A slot stays Nothing when anisotropy is off or
        ' its tip fails to project.
        _handlePoints = New Point?(2) {}
        _handleCenter = Project(New Point3D)
        DrawImplicitControlPlaneGuide()
        DrawImplicitControls()
        DrawImplicitLinkHandles()
        ' An unset checkbox counts as checked. Nothing is drawn when the origin does not project
        ' or while `_updating` is set.
        If _ellipsoid.IsChecked.GetValueOrDefault(True) AndAlso _handleCenter.HasValue AndAlso
                Not _updating Then
            ' An ArgumentException ends drawing quietly. Whatever was already added to the overlay
            ' stays there.
            Try
                Dim options = ReadOptions(False)
                Dim axes = options.Axes()
                Dim radii = options.Radii()
                Dim ringColors As Color() = {
                    Colors.OrangeRed,
                    Colors.LimeGreen,
                    Colors.DeepSkyBlue
                }
                ' Ring i lies in the plane of the other two axes and is drawn in the colour of
                ' handle i. For example, ring 0 uses axes 1 and 2, and ring 2 uses axes 0 and 1.
                For i = 0 To 2
                    Dim axisU = axes(
                        (i + 1) Mod 3
                    )
                    Dim axisV = axes(
                        (i + 2) Mod 3
                    )
                    ' Radii are divided by `_scale` to turn them into scene units, the same units
                    ' that Project takes.
                    Dim radiusU = radii(
                        (i + 1) Mod 3
                    ) / _scale
                    Dim radiusV = radii(
                        (i + 2) Mod 3
                    ) / _scale
                    ' AndAlso binds tighter than OrElse. So in rotate mode a ring is highlighted
                    ' when it is the chosen rotation axis, or when no axis is chosen (negative)
                    ' and the pointer hovers over it.
                    Dim active = _rotateMode.IsChecked = True AndAlso (i = _rotationAxis OrElse _rotationAxis < 0 AndAlso i = _hoverRing)
                    Dim ring As New Polyline With {
                        .Stroke = New SolidColorBrush(ringColors(i)),
                        .StrokeThickness = If(active, 3.5, 1.5),
                        .Opacity = If(active, 1, 0.8)
                    }
                    Dim path As New List(Of RingPoint)
                    ' Segments 0 to 64 give 65 points in steps of π/32. Segment 64 lands at 2π,
                    ' which repeats the first point and closes the loop.
                    For segment = 0 To 64
                        Dim angle = segment * Math.PI / 32
                        ' The point is U·rU·cos(angle) + V·rV·sin(angle). At angle 0 it sits on
                        ' axis U at radius rU, and at π/2 it sits on axis V at radius rV.
                        Dim position = New Point3D(
                            axisU.X * radiusU * Math.Cos(angle) + axisV.X * radiusV * Math.Sin(angle),
                            axisU.Y * radiusU * Math.Cos(angle) + axisV.Y * radiusV * Math.Sin(angle),
                            axisU.Z * radiusU * Math.Cos(angle) + axisV.Z * radiusV * Math.Sin(angle)
                        )
                        Dim screen = Project(position)
                        ' Points that fail to project are skipped, so the polyline can bridge a
                        ' gap. `path` keeps only the points that were drawn.
                        If screen.HasValue Then
                            ring.Points.Add(screen.Value)
                            path.Add(
                                New RingPoint With {
                                    .Screen = screen.Value,
                                    .Position = position
                                }
                            )
                        End If
                    Next
                    ' `_ringPaths` entry i belongs to ring i. It pairs each screen point with its
                    ' 3D position.
                    _ringPaths.Add(path)
                    _overlay.Children.Add(ring)
                Next
                ' Without anisotropy only the rings are shown. The Sub returns here and all three
                ' handle slots stay Nothing.
                If _anisotropy.IsChecked = False Then Return
                For handle = 0 To 2
                    Dim direction = axes(handle)
                    ' The handle sits at the tip of axis `handle`, one radius out from the origin
                    ' in scene units.
                    Dim length = radii(handle) / _scale
                    Dim point = Project(
                        New Point3D(
                            direction.X * length,
                            direction.Y * length,
                            direction.Z * length
                        )
                    )
                    _handlePoints(handle) = point
                    If point.HasValue Then
                        ' The filled dot is shown only in size mode. The caption is shown in both
                        ' modes.
                        If _sizeMode.IsChecked = True Then
                            Dim ellipse As New Ellipse With {
                                .Width = 14,
                                .Height = 14,
                                .Fill = New SolidColorBrush(ringColors(handle)),
                                .Stroke = Brushes.White,
                                .StrokeThickness = 1.5
                            }
                            ' The offset of 7 is half of the 14-pixel size, which centres the dot
                            ' on the projected tip.
                            Canvas.SetLeft(ellipse, point.Value.X - 7)
                            Canvas.SetTop(ellipse, point.Value.Y - 7)
                            _overlay.Children.Add(ellipse)
                        End If
                        ' In size mode the letter is followed by the radius in metres with four
                        ' significant digits, for example 125.37 gives "A 125.4 m". In other modes
                        ' the rotate arrow follows the letter.
                        Dim caption As New TextBlock With {
                            .Text = (New String() {
                            "A",
                            "B",
                            "C"
                        })(handle) & If(_sizeMode.IsChecked = True,
                            " " & radii(handle).ToString("G4", Globalization.CultureInfo.CurrentCulture) &
                            " m",
                            " ↻"),
                            .Foreground = PreviewBrush("Text"),
                            .Background = PreviewBrush("Background")
                        }
                        Canvas.SetLeft(caption, point.Value.X + 9)
                        Canvas.SetTop(caption, point.Value.Y - 8)
                        _overlay.Children.Add(caption)
                    End If
                Next
            Catch ex As ArgumentException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Emissive colour ignores scene lighting. Using the same material on the back keeps the mesh
    ''' visible from both sides.
    ''' </summary>
    Private Shared Sub AddEmissive(scene As Model3DGroup, mesh As MeshGeometry3D, color As Color)
        Dim material As New EmissiveMaterial(New SolidColorBrush(color))
        scene.Children.Add(
            New GeometryModel3D(mesh, material) With {
                .BackMaterial = material
            })
    End Sub

    ''' <summary>
    ''' Adds a box of full edge lengths dx, dy and dz centred on p. Indices are offset by
    ''' `firstVertex`, so several boxes can share one mesh.
    ''' </summary>
    Private Shared Sub AddBox(mesh As MeshGeometry3D, p As Point3D,
                              dx As Double, dy As Double, dz As Double)
        Dim firstVertex = mesh.Positions.Count
        ' x varies fastest, so a corner's index has its x sign in bit 0, y in bit 1 and z in bit
        ' 2. For example, 0 is (-,-,-), 1 is (+,-,-), 2 is (-,+,-) and 7 is (+,+,+).
        For Each z In {
            -1,
            1
        }
            For Each y In {
                -1,
                1
            }
                For Each x In {
                    -1,
                    1
                }
                    mesh.Positions.Add(
                        New Point3D(
                            p.X + x * dx / 2,
                            p.Y + y * dy / 2,
                            p.Z + z * dz / 2
                        )
                    )
                Next
            Next
        Next
        ' There are two triangles per face, in this order: z=-1, z=+1, y=-1, y=+1, x=-1, x=+1.
        For Each index In {
            0,
            2,
            3,
            0,
            3,
            1,
            4,
            5,
            7,
            4,
            7,
            6,
            0,
            1,
            5,
            0,
            5,
            4,
            2,
            6,
            7,
            2,
            7,
            3,
            0,
            4,
            6,
            0,
            6,
            2,
            1,
            3,
            7,
            1,
            7,
            5
        }
            mesh.TriangleIndices.Add(
                firstVertex + index
            )
        Next
    End Sub

    ''' <summary>
    ''' Builds a square prism along a→b with four side faces and no end caps. A segment shorter than
    ''' 1e-10 adds nothing.
    ''' </summary>
    Private Shared Sub AddRod(mesh As MeshGeometry3D,
                              a As Point3D,
                              b As Point3D,
                              radius As Double)
        Dim direction = b - a
        If direction.Length < 0.0000000001 Then Return
        direction.Normalize()
        ' The helper axis is switched when the direction is near the Z axis, so the cross product
        ' never comes out near zero.
        Dim helper = If(Math.Abs(direction.Z) < 0.9,
            New Vector3D(0, 0, 1),
            New Vector3D(0, 1, 0)
        )
        Dim normal = Vector3D.CrossProduct(direction, helper)
        normal.Normalize()
        normal *= radius
        ' Direction is a unit vector perpendicular to normal, so binormal also has length equal to
        ' radius. The faces therefore lie radius from the axis, and the corners lie radius·√2 from
        ' it.
        Dim binormal = Vector3D.CrossProduct(direction, normal)
        Dim firstVertex = mesh.Positions.Count
        For Each center In {
            a,
            b
        }
            For Each vector In {
                normal + binormal,
                normal - binormal,
                -normal - binormal,
                -normal + binormal
            }
                mesh.Positions.Add(center + vector)
            Next
        Next
        ' Corners 0 to 3 surround a and corners 4 to 7 surround b. Each side joins corners side
        ' and nextSide at both ends. Side 3 wraps back to corner 0.
        For side = 0 To 3
            Dim nextSide = (side + 1) Mod 4
            For Each index In {
                side,
                nextSide,
                nextSide + 4,
                side,
                nextSide + 4,
                side + 4
            }
                mesh.TriangleIndices.Add(
                    firstVertex + index
                )
            Next
        Next
    End Sub

    ''' <summary>
    ''' In advanced mode the manual choice gets a different label. Its position is unchanged, so
    ''' stored enum values still match the indices.
    ''' </summary>
    Private Sub CreateImplicitSamplingSettings(stored As GalvaRo.Blocks.LithologyModelParameters)
        Label(_settings, "ImplicitSampling")
        For Each choiceName In {
            "ImplicitSamplingManual",
            "ImplicitSamplingAdaptive"
        }
            _samplingMode.Items.Add(
                LocalizedChoice(
                    "LithologyModel",
                    If(_advancedMode AndAlso choiceName = "ImplicitSamplingManual",
                   "ImplicitAdvancedSamplingManual",
                   choiceName
               )
                )
            )
        Next
        _samplingMode.SelectedIndex = stored.ImplicitSampling
        _settings.Children.Add(_samplingMode)
        Label(_settings, "ImplicitDetail")
        For Each choiceName In {
            "ImplicitDetailDraft",
            "ImplicitDetailNormal",
            "ImplicitDetailFine"
        }
            _samplingDetail.Items.Add(
                LocalizedChoice("LithologyModel", choiceName)
            )
        Next
        _samplingDetail.SelectedIndex = stored.ImplicitDetail
        _settings.Children.Add(_samplingDetail)
        Label(_settings, "ImplicitAdaptiveHint")
        ' Handlers are attached after the stored indices are set, so the initial selection does
        ' not raise a change notification.
        AddHandler _samplingMode.SelectionChanged, AddressOf NotifyParametersChanged
        AddHandler _samplingDetail.SelectionChanged, AddressOf NotifyParametersChanged
    End Sub

    ''' <summary>
    ''' Index 1 is the adaptive choice. Detail is enabled only for adaptive, and the Size inputs
    ''' only for manual, including when no choice is selected (-1).
    ''' </summary>
    Private Sub UpdateImplicitSamplingInputs()
        If Not _implicitMode Then Return
        Dim manual = _samplingMode.SelectedIndex <> 1
        _samplingDetail.IsEnabled = Not manual
        Localize(
            _regularizationCaption,
            TextBlock.TextProperty,
            "LithologyModel",
            If(manual AndAlso _ellipsoidMode.SelectedIndex <> 1,
                "ImplicitRegularization",
                "ImplicitAdaptiveRegularization"
            )
        )
        ' Size inputs missing from `_inputs` are skipped.
        For Each suffix In {
            "X",
            "Y",
            "Z"
        }
            Dim input As TextBox = Nothing
            If _inputs.TryGetValue(
                "Size" & suffix,
                input
            ) Then input.IsEnabled = manual
        Next
    End Sub

    ''' <summary>
    ''' The JSON round trip makes a separate copy, so the caller's options object is never changed
    ''' here.
    ''' </summary>
    Private Sub SaveImplicitSamplingPreferences(options As GalvaRo.Blocks.LithologyModelParameters)
        Dim merged = System.Text.Json.JsonSerializer.Deserialize(
            Of GalvaRo.Blocks.LithologyModelParameters)(
                System.Text.Json.JsonSerializer.Serialize(options)
            )
        ' In adaptive mode a typed size is kept only when it parses as a finite number above zero
        ' in the current culture. Otherwise the previously stored preference is used. In manual
        ' mode the options are saved as given.
        If options.ImplicitSampling = GalvaRo.Blocks.ImplicitSamplingMode.Adaptive Then
            Dim stored = _preferences.Read()
            For Each propertyName In {
                "SizeX",
                "SizeY",
                "SizeZ"
            }
                Dim value As Double
                Dim valid = Double.TryParse(
                    _inputs(propertyName).Text,
                    Globalization.NumberStyles.Float,
                    Globalization.CultureInfo.CurrentCulture,
                    value
                ) AndAlso
                    IsFinite(value) AndAlso
                    value > 0
                GetType(GalvaRo.Blocks.LithologyModelParameters).GetProperty(propertyName).SetValue(
                    merged,
                    If(valid,
                        value,
                        CDbl(
                            GetType(GalvaRo.Blocks.LithologyModelParameters) _
                                .GetProperty(propertyName).GetValue(stored)
                        )
                    )
                )
            Next
        End If
        _preferences.Save(merged)
    End Sub

    Public ReadOnly Property SourceProject As MelviLor.ProyectoGeom
        Get
            Return _project
        End Get
    End Property
    ''' <summary>
    ''' A shortcut that looks up keys in the "LithologyModel" section. It is declared Overloads so
    ''' it sits beside any inherited T with other parameters.
    ''' </summary>
    Public Overloads Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("LithologyModel", key, args)
    End Function

End Class
