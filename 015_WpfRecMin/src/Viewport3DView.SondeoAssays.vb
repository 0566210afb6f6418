' Builds the 3D viewport models for one drillhole group: collar spheres, axis polylines, billboard
' name labels, lithology tubes and assay bars. Each model is added to viewport.Items and
' registered under an EntityKey made of the group index and a sub-key. AñadirSondeos3D drives
' AñadirSondeosEstado3D in two passes: one for active holes and, only when some exist, one for
' inactive holes. Each pass keeps only holes whose Active flag matches and passes that flag to
' UnitActivityAppearance for its colors. Geometry is batched: axis segments share one line
' geometry, collars share one mesh, and lithology and assay pieces get one mesh per display color,
' so the model count follows the number of colors, not the number of holes.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Windows.Media
Imports ACadSharp
Imports HelixToolkit
Imports HelixToolkit.Geometry
Imports HelixToolkit.SharpDX
Imports QuavaRex.Dxf
Imports MelviLor
Imports GalvaRo
Imports RMFreeCore
Imports RMFreeForms
Imports GarmeRen
Imports SharpDX
Imports SharpDX.Direct3D11
Imports System.Drawing.Drawing2D
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Media3D
Imports Microsoft.VisualBasic
Imports HelixToolkit.Wpf.SharpDX

Partial Public Class Viewport3DView
    Inherits System.Windows.Controls.UserControl

    Private Shared Sub AddLineGeometrySegment(positions As HelixToolkit.Vector3Collection,
                                            indices As HelixToolkit.IntCollection,
                                           startPoint As System.Numerics.Vector3,
                                            endPoint As System.Numerics.Vector3)
        ' The segment's first vertex lands at the current end of positions, so the two indices
        ' point at the pair added here. For example, with 4 existing positions the new points
        ' become 4 and 5 and the indices 4, 5 are appended. This keeps a shared positions/indices
        ' pair valid as a line-list geometry.
        Dim startIndex As Integer = positions.Count

        positions.Add(startPoint)
        positions.Add(endPoint)

        indices.Add(startIndex)
        indices.Add(startIndex + 1)
    End Sub

    ''' <summary>
    ''' Accepts either color encoding by looking at the top byte. A zero top byte is read as an OLE
    ''' color and made fully opaque. Any other top byte is read as ARGB and its alpha is kept. For
    ''' example, &amp;H0000FF has alpha 0, is read through FromOle as pure red, and gives Color4(1,
    ''' 0, 0, 1).
    ''' </summary>
    Private Function AnyColorIntToColor4(colorInt As Integer) As HelixToolkit.Maths.Color4
        ' Shift binds tighter than And here, so this is (colorInt >> 24) And &HFF. The mask
        ' removes the sign extension that the arithmetic shift puts on negative ARGB values.
        Dim alpha As Integer = colorInt >> 24 And &HFF

        If alpha = 0 Then
            Dim c = System.Drawing.ColorTranslator.FromOle(colorInt)
            Return New HelixToolkit.Maths.Color4(c.R / 255.0F, c.G / 255.0F, c.B / 255.0F, 1.0F)
        Else
            Dim c = System.Drawing.Color.FromArgb(colorInt)
            Return New HelixToolkit.Maths.Color4(c.R / 255.0F, c.G / 255.0F, c.B / 255.0F, c.A / 255.0F)
        End If
    End Function

    ''' <summary>
    ''' Passing Nothing asks for both activity passes, active holes first and then inactive holes.
    ''' </summary>
    Private Sub AñadirSondeos3D(groupIndex As Integer)
        AñadirSondeosEstado3D(groupIndex, Nothing)
    End Sub

    ''' <summary>
    ''' unitActive chooses which holes a pass draws. True keeps holes with Active = True and False
    ''' keeps the rest. Nothing makes the method call itself once per state. Groups that are
    ''' deleted, hidden, empty or out of range produce no models.
    ''' </summary>
    Private Sub AñadirSondeosEstado3D(groupIndex As Integer, unitActive? As Boolean)
        Dim manager = _proyecto?.Sondeos
        If manager IsNot Nothing AndAlso groupIndex >= 0 AndAlso groupIndex < manager.Groups.Count Then
            Dim group = manager.Groups(groupIndex)
            If group IsNot Nothing AndAlso Not group.Deleted AndAlso group.Visible AndAlso group.Count <> 0 Then
                ' Called before any display setting is read, so later steps see initialized assay
                ' display settings even on groups that never had them.
                group.EnsureAssayDisplaySettings()

                If Not unitActive.HasValue Then
                    AñadirSondeosEstado3D(groupIndex, True)
                    ' The inactive pass runs only if at least one hole in the group is inactive,
                    ' so fully active groups get a single set of models.
                    If manager.GetSondeosOfGroup(groupIndex).Any(Function(h) Not h.Active) Then
                        AñadirSondeosEstado3D(groupIndex, False)
                    End If
                    Return
                End If

                ' The group-level dimming factor scales alpha on collars, lithology and assays,
                ' and the brightness of label foregrounds. An inactive group is drawn at 30 %.
                Dim activeFactor = If(group.Active, 1.0F, 0.3F)
                Dim positions As New HelixToolkit.Vector3Collection()
                Dim indices As New HelixToolkit.IntCollection()
                Dim index = 0
                Dim dia As New HelixToolkit.Geometry.MeshBuilder(True, False, False)
                Dim radiusDia = CSng(group.CollarRadius)
                Dim drillNameStyle = RMFreeCore.Configuration.SondeoNameStyle.Current
                Dim Labels As New List(Of HelixToolkit.SharpDX.TextInfoExt)
                ' Label foreground is dimmed by both the group state and the hole state. An active
                ' group with inactive holes gets 40/255 ≈ 0.157. An inactive group with inactive
                ' holes gets 0.3 × 0.157 ≈ 0.047.
                Dim labelForeground = SondeoNameColor3D(activeFactor * If(unitActive.Value, 1.0F, 40 / 255.0F))
                If group.DrawAxis OrElse group.DrawNames Then

                    For Each Sondeo In manager.GetSondeosOfGroup(groupIndex).Where(Function(h) h.Active = unitActive.Value)


                        If Sondeo IsNot Nothing AndAlso Sondeo.Puntos3D IsNot Nothing AndAlso Sondeo.Puntos3D.Count <> 0 Then
                            If group.DrawAxis Then
                                If Sondeo.Puntos3D.Count >= 2 Then
                                    ' Each consecutive pair of survey points becomes its own
                                    ' segment with two fresh vertices, so shared points are
                                    ' duplicated. index always equals positions.Count, which keeps
                                    ' the indices aligned. For example, 3 points give 2 segments,
                                    ' 4 positions and indices 0,1,2,3.
                                    For i = 1 To Sondeo.Puntos3D.Count - 1
                                        positions.Add(ToVec3(Sondeo.Puntos3D(i - 1)))
                                        positions.Add(ToVec3(Sondeo.Puntos3D(i)))
                                        indices.Add(index)
                                        indices.Add(index + 1)
                                        index += 2
                                    Next
                                End If
                                ' Collars are drawn only together with the axis and only at the
                                ' first survey point. Every collar of the pass goes into the
                                ' single dia builder, so they become one mesh.
                                dia.AddSphere(ToVec3(Sondeo.Puntos3D(0)), radiusDia, 32, 32)
                            End If

                            If group.DrawNames AndAlso Not String.IsNullOrWhiteSpace(Sondeo.Nombre) Then
                                ' A hole can produce several labels, one per anchor that the group
                                ' returns. Every label of the pass shares one foreground, and its
                                ' background is derived from that foreground.
                                For Each anchor In group.GetNameAnchors(Sondeo)
                                    Dim label = CreateSondeoLabel3D(Sondeo.Nombre, ToVec3(anchor.Item1))
                                    label.Foreground = labelForeground
                                    label.Background = SondeoNameBackground3D(labelForeground)
                                    label.VerticalAlignment = HelixToolkit.SharpDX.BillboardVerticalAlignment.Bottom
                                    Labels.Add(label)
                                Next
                            End If
                        End If
                    Next

                    If group.DrawAxis Then
                        ' If no hole in the pass had two or more points, no line model is created.
                        ' The collar mesh below is still attempted.
                        If positions.Count > 0 Then
                            Dim geom As New HelixToolkit.SharpDX.LineGeometry3D
                            geom.Positions = positions
                            geom.Indices = indices
                            Dim colorLine As System.Windows.Media.Color
                            Dim colorEnt As System.Drawing.Color
                            ' A ColorArgb of 0 means no group color and falls back to orange.
                            ' Either color then goes through UnitActivityAppearance for the
                            ' current pass.
                            If group.ColorArgb = 0 Then
                                colorEnt = System.Drawing.Color.Orange
                                colorLine = ArgbToMediaColor(UnitActivityAppearance.Apply(colorEnt.ToArgb, unitActive.Value))
                            Else
                                colorLine = ArgbToMediaColor(UnitActivityAppearance.Apply(group.ColorArgb, unitActive.Value))
                            End If
                            ' Inactive groups override the line alpha. The active-hole pass gets a
                            ' fixed 75 of 255, and the inactive-hole pass keeps 30 % of the alpha
                            ' that UnitActivityAppearance produced.
                            If Not group.Active Then
                                colorLine = System.Windows.Media.Color.FromArgb(If(unitActive.Value, CByte(75), CByte(colorLine.A * 0.3)), colorLine.R, colorLine.G, colorLine.B)
                            End If


                            Dim line = New HelixToolkit.Wpf.SharpDX.LineGeometryModel3D With {
                            .Geometry = geom,
                            .Color = colorLine,
                            .Thickness = 1.0 * LineThickness3DFactor
                        }

                            viewport.Items.Add(line)

                            ' The sub-key "axis" depends only on the group index and not on the
                            ' pass. Both passes therefore register under the same key.
                            RegisterModel(New EntityKey(TipoEntidad.Sondeo, groupIndex, "axis"), line)
                        End If

                        Dim diaMeshGeom = HelixToolkit.SharpDX.Converter.ToMeshGeometry3D(dia)
                        ' An empty builder, where DrawAxis is on but no hole had points, produces
                        ' no collar model.
                        If diaMeshGeom IsNot Nothing AndAlso diaMeshGeom.Positions IsNot Nothing AndAlso diaMeshGeom.Positions.Count > 0 Then
                            Dim colorEnt As System.Drawing.Color
                            Dim colorArgb As Integer
                            ' A ColorArgbInicio of 0 falls back to red for the collar spheres.
                            If group.ColorArgbInicio = 0 Then
                                colorEnt = System.Drawing.Color.Red
                                colorArgb = colorEnt.ToArgb
                            Else
                                colorArgb = group.ColorArgbInicio
                            End If
                            ' The activity appearance is applied before the group factor, so an
                            ' inactive hole in an inactive group is dimmed twice.
                            Dim color = ArgbToColor4(UnitActivityAppearance.Apply(colorArgb, unitActive.Value))
                            color.Alpha *= activeFactor

                            Dim diaMat = New HelixToolkit.Wpf.SharpDX.PhongMaterial() With {
                            .DiffuseColor = color,
                            .AmbientColor = New HelixToolkit.Maths.Color4(0.35F, 0.35F, 0.35F, activeFactor),
                            .SpecularColor = New HelixToolkit.Maths.Color4(0.35F, 0.35F, 0.35F, activeFactor),
                            .SpecularShininess = 20.0F
                        }

                            Dim mesh = New HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D() With {
                            .Geometry = diaMeshGeom,
                            .Material = diaMat,
                            .CullMode = CullMode.Back,
                            .IsTransparent = (Not group.Active OrElse Not unitActive.Value)
                        }

                            viewport.Items.Add(mesh)

                            RegisterModel(New EntityKey(TipoEntidad.Sondeo, groupIndex, "marks"), mesh)

                        End If


                    End If

                    ' labelIndex numbers the billboard chunks of this pass to build distinct keys:
                    ' labels-0, labels-1, and so on.
                    Dim labelIndex = 0
                    ' The chunk size shrinks with the square of the font size relative to 8, so
                    ' large fonts use fewer labels per billboard image. Font 8 gives 128. Font 16
                    ' gives 128 × 0.25 = 32. Font 32 gives 8. Font 4 would give 512 and is clamped
                    ' to 128.
                    Dim labelsPerImage = Clamp(CInt(128 * (8.0 / drillNameStyle.SondeoNameFontSize) ^ 2), 8, 128)
                    For Each slice In Chunk(Labels, labelsPerImage)
                        ' Each chunk is rendered into one billboard image through the viewport's
                        ' EffectsManager. The chunk is stored in Tag so the labels behind the
                        ' image stay reachable from the model.
                        Dim sourceImage = slice.ToBillboardImage3D(viewport.EffectsManager)
                        Dim label = New HelixToolkit.Wpf.SharpDX.BillboardTextModel3D() With {
                                .Geometry = sourceImage,
                                .FixedSize = True, 'esto es para que el texto no cambie de tamaño
                                .IsHitTestVisible = False,
                                .Tag = slice
                        }
                        viewport.Items.Add(label)
                        RegisterModel(New EntityKey(TipoEntidad.Sondeo, groupIndex, "labels-" & labelIndex), label)
                        labelIndex += 1
                    Next
                End If

                ' Lithology runs regardless of DrawAxis and DrawNames. Its tube half-width is kept
                ' at or above 0.0005, so a zero or negative LithologyWidth still gives a visible
                ' tube.
                If group.DrawLithology Then
                    Dim mitadDiam = Math.Max(0.0005, group.LithologyWidth / 2)
                    Dim theta As Integer = 20
                    ' Builders are keyed by the final display color, so every interval of that
                    ' color across all holes in the pass merges into one mesh and one model.
                    Dim meshesByColor As New Dictionary(Of Integer, HelixToolkit.Geometry.MeshBuilder)
                    For Each sondeo In manager.GetSondeosOfGroup(groupIndex).Where(Function(h) h.Active = unitActive.Value)
                        If sondeo IsNot Nothing AndAlso sondeo.Lithologias IsNot Nothing Then
                            For Each intervalo In New GarmeRen.SondeoZoneDisplay(sondeo, group).LithologyIntervals()
                                If intervalo IsNot Nothing Then
                                    Dim colorInt = GarmeRen.SondeoIntervalColor.ToArgb(intervalo.ColorArgb)
                                    ' The zone display adjusts the interval color before it is
                                    ' used as the key, so intervals that end up the same color are
                                    ' merged.
                                    colorInt = GarmeRen.SondeoZoneDisplay.DisplayColor(colorInt, intervalo)
                                    If Not meshesByColor.ContainsKey(colorInt) Then
                                        meshesByColor(colorInt) = New HelixToolkit.Geometry.MeshBuilder(True, True, False)
                                    End If
                                    ' A sphere is added at the interval start only when the zone
                                    ' display asks for a joint there, so consecutive tubes get a
                                    ' rounded join instead of a seam.
                                    If GarmeRen.SondeoZoneDisplay.LithologyJointAtStart(intervalo) Then
                                        meshesByColor(colorInt).AddSphere(ToVec3(intervalo.PuntoInicio), CSng(mitadDiam), theta, 10)
                                    End If
                                    ' Each interval becomes a capped cylinder from its start point
                                    ' to its end point with 20 divisions around.
                                    meshesByColor(colorInt).AddCylinder(ToVec3(intervalo.PuntoInicio), ToVec3(intervalo.PuntoFin), CSng(mitadDiam), theta, True, True)
                                End If
                            Next
                        End If
                    Next

                    For Each acc In meshesByColor

                        Dim mesh = HelixToolkit.SharpDX.Converter.ToMeshGeometry3D(acc.Value)
                        If mesh IsNot Nothing AndAlso mesh.Positions IsNot Nothing AndAlso mesh.Positions.Count <> 0 Then
                            ' For active holes, the stored color is decoded by
                            ' AnyColorIntToColor4, which accepts either OLE or ARGB. For inactive
                            ' holes, it is read as ARGB after UnitActivityAppearance has been
                            ' applied.
                            Dim color As HelixToolkit.Maths.Color4 = AnyColorIntToColor4(acc.Key)
                            If Not unitActive.Value Then
                                color = ArgbToColor4(UnitActivityAppearance.Apply(acc.Key, False))
                            End If

                            color.Alpha *= activeFactor

                            ' Ambient equals diffuse and specular is black, so lithology colors
                            ' look flat and keep their legend color without highlights.
                            Dim mat = New HelixToolkit.Wpf.SharpDX.PhongMaterial() With {
                            .DiffuseColor = color,
                            .AmbientColor = color,
                            .SpecularColor = New HelixToolkit.Maths.Color4(0, 0, 0, activeFactor),
                            .SpecularShininess = 0
                        }

                            Dim model = New HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D() With {
                        .Geometry = mesh,
                        .Material = mat,
                        .CullMode = CullMode.None,
                            .IsTransparent = Not group.Active OrElse color.Alpha < 1
                        }

                            viewport.Items.Add(model)

                            ' The key includes the color integer, written with the invariant
                            ' culture so it reads the same under every locale. This makes one key
                            ' per lithology color within the group.
                            RegisterModel(New EntityKey(TipoEntidad.Sondeo, groupIndex, "lito_" & acc.Key.ToString(CultureInfo.InvariantCulture)), model)

                        End If
                    Next

                End If

                If group.DrawAssays Then
                    AddSondeoAssaysEstado3D(manager, group, groupIndex, activeFactor, unitActive.Value)
                End If

                ' Zones are added on every pass, whether or not axis, names, lithology or assays
                ' are enabled.
                AddSondeoZones3D(manager, group, groupIndex, activeFactor, unitActive.Value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same two-pass pattern as AñadirSondeos3D, but for assays only. The inactive pass runs only
    ''' if the group has an inactive hole.
    ''' </summary>
    Private Sub AddSondeoAssays3D(manager As GarmeRen.SondeoManager, group As GarmeRen.SondeoGroup, groupIndex As Integer, activeFactor As Single)
        AddSondeoAssaysEstado3D(manager, group, groupIndex, activeFactor, True)
        If manager.GetSondeosOfGroup(groupIndex).Any(Function(h) Not h.Active) Then
            AddSondeoAssaysEstado3D(manager, group, groupIndex, activeFactor, False)
        End If

    End Sub

    ''' <summary>
    ''' Draws up to two assay bars per interval, a right one and a left one, for holes whose Active
    ''' equals unitActive. A side is drawn only if its display is enabled and its field name
    ''' resolves to an assay field. Bar radius comes from the display's width for the value, and
    ''' color comes from the legend. Pieces are batched per color before AddAssayModels3D turns them
    ''' into models.
    ''' </summary>
    Private Sub AddSondeoAssaysEstado3D(manager As GarmeRen.SondeoManager, group As GarmeRen.SondeoGroup, groupIndex As Integer, activeFactor As Single, Optional unitActive As Boolean = True)
        If manager Is Nothing OrElse group Is Nothing Then
            Return
        End If
        group.EnsureAssayDisplaySettings()
        Dim displayRight = group.RightAssayDisplay
        Dim displayLeft = group.LeftAssayDisplay

        Dim rightLegend As LegendDefinition = Nothing
        Dim leftLegend As LegendDefinition = Nothing
        ' Legends are loaded only for enabled displays. A disabled side leaves its legend as
        ' Nothing.
        If displayRight IsNot Nothing AndAlso displayRight.Enabled Then
            rightLegend = LoadAssayLegend3D(SondeoAssayLegends.GetLegendName(group, displayRight, group.ColorFieldName1, group.ColorLegendName1))
        End If
        If displayLeft IsNot Nothing AndAlso displayLeft.Enabled Then
            leftLegend = LoadAssayLegend3D(SondeoAssayLegends.GetLegendName(group, displayLeft, group.ColorFieldName2, group.ColorLegendName2))
        End If

        If displayRight Is Nothing AndAlso displayLeft Is Nothing Then
            Return
        End If

        Dim rightField As String = ""
        If displayRight IsNot Nothing Then rightField = displayRight.FieldName
        ' A blank display field falls back to the group's older color field: field 1 for the right
        ' side and field 2 for the left.
        If String.IsNullOrWhiteSpace(rightField) Then rightField = group.ColorFieldName1
        Dim leftField As String = ""
        If displayLeft IsNot Nothing Then leftField = displayLeft.FieldName
        If String.IsNullOrWhiteSpace(leftField) Then leftField = group.ColorFieldName2

        Dim rightFieldIndex = -1
        Dim leftFieldIndex = -1
        If displayRight IsNot Nothing AndAlso displayRight.Enabled AndAlso Not String.IsNullOrWhiteSpace(rightField) Then
            ' Field names match without regard to case. An unknown name yields -1, which turns
            ' that side off below without raising an error.
            rightFieldIndex = group.AssayFields.FindIndex(Function(f) String.Equals(f.Name, rightField, StringComparison.OrdinalIgnoreCase))
        End If
        If displayLeft IsNot Nothing AndAlso displayLeft.Enabled AndAlso Not String.IsNullOrWhiteSpace(leftField) Then
            leftFieldIndex = group.AssayFields.FindIndex(Function(f) String.Equals(f.Name, leftField, StringComparison.OrdinalIgnoreCase))
        End If

        Dim drawRight = rightFieldIndex >= 0
        Dim drawLeft = leftFieldIndex >= 0
        ' bars decides the shape. One active side draws a full cylinder. Two active sides split
        ' the circumference into two half tubes.
        Dim bars = If(drawRight, 1, 0) + If(drawLeft, 1, 0)
        If bars = 0 Then Return

        Dim rightMeshes As New Dictionary(Of Integer, MeshAcc)
        Dim leftMeshes As New Dictionary(Of Integer, MeshAcc)

        For Each sondeo In manager.GetSondeosOfGroup(groupIndex).Where(Function(h) h.Active = unitActive)
            If sondeo Is Nothing OrElse sondeo.Assays Is Nothing Then Continue For

            For Each intervalo In New SondeoZoneDisplay(sondeo, group).AssayIntervals()
                If intervalo Is Nothing Then
                    Continue For
                End If

                Dim pA = ToVec3(intervalo.PuntoInicio)
                Dim pB = ToVec3(intervalo.PuntoFin)
                ' Intervals shorter than 1e-4, since the squared-distance threshold is 1e-8, are
                ' skipped. This avoids building a tube along a degenerate axis.
                If System.Numerics.Vector3.DistanceSquared(pA, pB) <= 0.00000001F Then
                    Continue For
                End If

                If drawRight Then
                    Dim assayVal = intervalo.GetAssayValue(rightFieldIndex)
                    If assayVal IsNot Nothing Then
                        Dim val = GetAssayNumericValue(assayVal)
                        If val.HasValue Then
                            Dim width = displayRight.CalculateDisplayWidth(val.Value)
                            ' Only a positive, finite width is drawn. A zero, negative, NaN or
                            ' infinite result from CalculateDisplayWidth drops the interval for
                            ' this side.
                            If width > 0 AndAlso Not Double.IsNaN(width) AndAlso Not Double.IsInfinity(width) Then
                                ' The legend decides the color from the raw value. The value's own
                                ' ColorArgb is passed as well, and the zone display adjusts the
                                ' result last.
                                Dim colorRgb = SondeoAssayColorResolver.ResolveColor(assayVal.Value, rightLegend, assayVal.ColorArgb)
                                colorRgb = SondeoZoneDisplay.DisplayColor(colorRgb, intervalo)
                                If Not rightMeshes.ContainsKey(colorRgb) Then rightMeshes(colorRgb) = New MeshAcc()
                                If bars = 1 Then
                                    AppendCylinder(rightMeshes(colorRgb), pA, pB, width, 24, True, True)
                                Else
                                    ' With two bars, the right half starts at -π/2 and sweeps π,
                                    ' so it covers the angles opposite the left half.
                                    AppendHalfCylinder(rightMeshes(colorRgb), pA, pB, width, 24, -Math.PI / 2, Math.PI, True, True)
                                End If
                            End If
                        End If
                    End If
                End If

                If drawLeft Then
                    Dim assayVal = intervalo.GetAssayValue(leftFieldIndex)
                    If assayVal IsNot Nothing Then
                        Dim val = GetAssayNumericValue(assayVal)
                        If val.HasValue Then
                            Dim width = displayLeft.CalculateDisplayWidth(val.Value)
                            If width > 0 AndAlso Not Double.IsNaN(width) AndAlso Not Double.IsInfinity(width) Then
                                Dim colorRgb = SondeoAssayColorResolver.ResolveColor(assayVal.Value, leftLegend, assayVal.ColorArgb)
                                colorRgb = SondeoZoneDisplay.DisplayColor(colorRgb, intervalo)
                                If Not leftMeshes.ContainsKey(colorRgb) Then leftMeshes(colorRgb) = New MeshAcc()
                                If bars = 1 Then
                                    AppendCylinder(leftMeshes(colorRgb), pA, pB, width, 24, True, True)
                                Else
                                    ' The left half starts at π/2 and sweeps π, which complements
                                    ' the right half from -π/2 to π/2. Together the two halves
                                    ' close the circle, and each has its own radius.
                                    AppendHalfCylinder(leftMeshes(colorRgb), pA, pB, width, 24, Math.PI / 2, Math.PI, True, True)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        Next

        ' Right and left use separate prefixes and separate ordinals, so their keys never collide
        ' within a group.
        AddAssayModels3D(rightMeshes, groupIndex, "assay_right", activeFactor, unitActive)
        AddAssayModels3D(leftMeshes, groupIndex, "assay_left", activeFactor, unitActive)
    End Sub

    ''' <summary>
    ''' Turns each non-empty per-color accumulator into one model. Colors are passed through
    ''' UnitActivityAppearance for the pass, and alpha is scaled by activeFactor.
    ''' </summary>
    Private Sub AddAssayModels3D(meshes As Dictionary(Of Integer, MeshAcc), groupIndex As Integer, subKeyPrefix As String, activeFactor As Single, Optional unitActive As Boolean = True)
        If meshes Is Nothing Then Return
        ' The ordinal counts only models actually added, so skipped empty accumulators leave no
        ' gaps in the key numbers.
        Dim modelOrdinal = 0
        For Each kvp In meshes
            Dim acc = kvp.Value
            If acc Is Nothing OrElse acc.Pos.Count = 0 OrElse acc.Ind.Count = 0 Then Continue For
            Dim mesh = acc.ToMeshGeometry3D()
            Dim argb = System.Drawing.Color.FromArgb(UnitActivityAppearance.Apply(kvp.Key, unitActive))
            ' Alpha combines the color's own alpha with the group factor. An opaque color in an
            ' inactive group becomes 1 × 0.3 = 0.3 and is flagged transparent below.
            Dim alpha = argb.A / 255.0F * activeFactor
            Dim mat = New HelixToolkit.Wpf.SharpDX.DiffuseMaterial() With {
                .DiffuseColor = New HelixToolkit.Maths.Color4(argb.R / 255.0F, argb.G / 255.0F, argb.B / 255.0F, alpha)
            }
            Dim model = New HelixToolkit.Wpf.SharpDX.MeshGeometryModel3D() With {
                .Geometry = mesh,
                .Material = mat,
                .CullMode = CullMode.None,
                .IsTransparent = alpha < 1.0F
            }
            viewport.Items.Add(model)
            RegisterModel(New EntityKey(TipoEntidad.Sondeo, groupIndex, subKeyPrefix & "_" & modelOrdinal.ToString(CultureInfo.InvariantCulture)), model)
            modelOrdinal += 1
        Next
    End Sub

    ''' <summary>
    ''' A full tube is built as two half tubes, one from 0 and one from π, each sweeping π. The cap
    ''' flags are passed to both halves.
    ''' </summary>
    Private Sub AppendCylinder(acc As MeshAcc, pA As System.Numerics.Vector3, pB As System.Numerics.Vector3, radius As Double, thetaDiv As Integer, capStart As Boolean, capEnd As Boolean)
        AppendHalfCylinder(acc, pA, pB, radius, thetaDiv, 0.0, Math.PI, capStart, capEnd)
        AppendHalfCylinder(acc, pA, pB, radius, thetaDiv, Math.PI, Math.PI, capStart, capEnd)
    End Sub

    ''' <summary>
    ''' Produces two unit vectors perpendicular to axisUnit and to each other, with axisUnit assumed
    ''' to be nonzero. Crossing with a reference nearly parallel to the axis would give a near-zero
    ''' vector that cannot be normalized.
    ''' </summary>
    Private Sub BuildBasis(axisUnit As System.Numerics.Vector3, ByRef n1 As System.Numerics.Vector3, ByRef n2 As System.Numerics.Vector3)
        ' pick a reference not parallel to axis
        Dim refv = If(Math.Abs(System.Numerics.Vector3.Dot(axisUnit, System.Numerics.Vector3.UnitZ)) > 0.99F, System.Numerics.Vector3.UnitX, System.Numerics.Vector3.UnitZ)
        ' For a vertical axis, UnitZ with reference UnitX, n1 = Z × X = Y and then n2 = Z × Y =
        ' −X. For a horizontal axis UnitX with reference Z, n1 = −Y and n2 = −Z.
        n1 = System.Numerics.Vector3.Cross(axisUnit, refv)
        n1 = System.Numerics.Vector3.Normalize(n1)
        ' n2 is crossed from the axis and n1, not from the reference, so the three vectors form a
        ' right-handed orthogonal frame even when the reference was not perpendicular to the axis.
        n2 = System.Numerics.Vector3.Cross(axisUnit, n1)
        n2 = System.Numerics.Vector3.Normalize(n2)
    End Sub

End Class
