' Applies edited display properties to one group of the loaded project: blocks, sondeos (drill
' holes), triangles or surfaces. Each Apply method first checks that there is a project and that
' the index is in range. It then clamps or rejects bad input and exits when the stored value
' already matches. Otherwise it routes the change through GroupEditService.ChangeProperty, or
' builds a command and runs it with EjecutarComando, passing a translated description. The Preview
' methods skip that path: they write straight into the sondeo group, redraw the 2D view and share
' one pending flag and timer, so a burst of previews triggers a single 3D refresh.
Imports ACadSharp
Imports RecMin.Combinations
Imports RecMin.CommonTypes
Imports MelviLor.ModeloGeometria
Imports GalvaRo
Imports GarmeRen
Imports System.ComponentModel
Imports System.Math
Imports System.Media
Imports System.Reflection.Emit
Imports System.Runtime.CompilerServices
Imports Windows.Win32.System
Imports WpfRecMin.RecMinUtiles

Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl


    ''' <summary>
    ''' Turns a transparency percentage into the group's Opacity, where 100 % transparent means
    ''' opacity 0 and 0 % means opacity 1.
    ''' </summary>
    Private Sub ApplyBlockTransparency(groupIndex As Integer, transparencyPercent As Double)
        If _proyecto Is Nothing Then Exit Sub
        If _proyecto.Bloques Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Bloques.Groups.Count Then Exit Sub

        ' Clamps the input to 0..100 before converting, so for example -5 becomes 0 and 150
        ' becomes 100 (opacity 0).
        transparencyPercent = Math.Max(0R, Math.Min(100R, transparencyPercent))
        ' Example: 30 % transparency gives 1 - 0.30 = 0.7 opacity.
        Dim ratio = 1 - (transparencyPercent / 100.0R)
        Dim group = _proyecto.Bloques.Groups(groupIndex)
        ' Compares with a tolerance because the ratio comes from a floating-point division, and an
        ' exact comparison could issue a redundant change for a visually identical value.
        If Math.Abs(group.Opacity - ratio) < 0.000001 Then Exit Sub
        MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
            _proyecto,
            TipoEntidad.Bloque,
            New Integer() {groupIndex},
            Function(entityGroup) CType(entityGroup, BlockGroup).Opacity,
            Sub(entityGroup, value) CType(entityGroup, BlockGroup).Opacity = value,
            ratio,
            TranslateDrawView("Command.ChangeBlockTransparency"))
    End Sub

    ''' <summary>
    ''' Stores the block draw size as a percentage in the range 1..100.
    ''' </summary>
    Private Sub ApplyBlockDrawSizePercent(groupIndex As Integer, drawSizePercent As Double)
        If _proyecto Is Nothing Then Exit Sub
        If _proyecto.Bloques Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Bloques.Groups.Count Then Exit Sub

        ' The lower bound is 1 rather than 0, so a value of 0 becomes 1 and 250 becomes 100.
        drawSizePercent = Math.Max(1R, Math.Min(100R, drawSizePercent))
        Dim group = _proyecto.Bloques.Groups(groupIndex)
        If Math.Abs(group.DrawSizePercent - drawSizePercent) < 0.000001 Then Exit Sub
        MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
            _proyecto,
            TipoEntidad.Bloque,
            New Integer() {groupIndex},
            Function(entityGroup) CType(entityGroup, BlockGroup).DrawSizePercent,
            Sub(entityGroup, value) CType(entityGroup, BlockGroup).DrawSizePercent = value,
            drawSizePercent,
            TranslateDrawView("Command.ChangeBlockDrawSize"))
    End Sub

    ''' <summary>
    ''' Changes the lithology column width of a sondeo group and remembers the width as a user
    ''' appearance preference.
    ''' </summary>
    Private Sub ApplySondeoLithologyWidth(groupIndex As Integer, lithologyWidth As Double)
        If _proyecto Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Sondeos.Groups.Count Then Exit Sub
        ' Rejects NaN, infinities and non-positive widths outright instead of clamping them.
        If Double.IsNaN(lithologyWidth) OrElse Double.IsInfinity(lithologyWidth) OrElse lithologyWidth <= 0 Then Exit Sub

        Dim sondeoGroup = _proyecto.Sondeos.Groups(groupIndex)
        sondeoGroup.EnsureAssayDisplaySettings()
        ' The preference is saved before the equality check, so it is recorded even when the group
        ' already has this width, for example after a preview has written the same value.
        _sondeoAppearancePreferences.SaveLithologyWidth(lithologyWidth)
        ' PreviewSondeoLithologyWidth writes LithologyWidth directly. After a preview, this check
        ' finds no difference and returns without issuing a change.
        If Math.Abs(sondeoGroup.LithologyWidth - lithologyWidth) < 0.000000000001 Then Exit Sub
        MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
            _proyecto,
            TipoEntidad.Sondeo,
            New Integer() {groupIndex},
            Function(entityGroup) CType(entityGroup, SondeoGroup).LithologyWidth,
            Sub(entityGroup, value) CType(entityGroup, SondeoGroup).LithologyWidth = value,
            lithologyWidth,
            TranslateDrawView("Command.ChangeLithologyWidth"))
    End Sub

    ''' <summary>
    ''' Sets the triangle group's edge width. Zero is accepted here, unlike surface line widths.
    ''' </summary>
    Private Sub ApplyTriangleEdgeWidth(groupIndex As Integer, edgeWidth As Integer)
        If _proyecto Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Triangulos.Groups.Count Then Exit Sub
        If edgeWidth < 0 Then Exit Sub

        ' EdgeWidth is compared and stored as Single, so the integer is converted once and used
        ' for both the check and the new value.
        Dim width As Single = CSng(edgeWidth)
        If _proyecto.Triangulos.Groups(groupIndex).EdgeWidth <> width Then
            MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
                _proyecto,
                TipoEntidad.Triangulo,
                New Integer() {groupIndex},
                Function(entityGroup) CType(entityGroup, TriangleGroup).EdgeWidth,
                Sub(entityGroup, value) CType(entityGroup, TriangleGroup).EdgeWidth = value,
                width,
                TranslateDrawView("Command.ChangeTriangleEdgeWidth"))
        End If
    End Sub

    ''' <summary>
    ''' Switches whether triangle edges follow the fill colour or use their own EdgeColorArgb.
    ''' </summary>
    Private Sub ApplyTriangleEdgeSameAsFill(groupIndex As Integer, sameAsFill As Boolean)
        If _proyecto Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Triangulos.Groups.Count Then Exit Sub

        If _proyecto.Triangulos.Groups(groupIndex).EdgeSameAsFill <> sameAsFill Then
            MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
                _proyecto,
                TipoEntidad.Triangulo,
                New Integer() {groupIndex},
                Function(entityGroup) CType(entityGroup, TriangleGroup).EdgeSameAsFill,
                Sub(entityGroup, value) CType(entityGroup, TriangleGroup).EdgeSameAsFill = value,
                sameAsFill,
                TranslateDrawView("Command.ChangeTriangleEdgeColorMode"))
        End If
    End Sub

    ''' <summary>
    ''' colorArgb is an ARGB colour packed into an Integer, compared exactly against the stored
    ''' value.
    ''' </summary>
    Private Sub ApplyTriangleEdgeColor(groupIndex As Integer, colorArgb As Integer)
        If _proyecto Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Triangulos.Groups.Count Then Exit Sub

        If _proyecto.Triangulos.Groups(groupIndex).EdgeColorArgb <> colorArgb Then
            MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
                _proyecto,
                TipoEntidad.Triangulo,
                New Integer() {groupIndex},
                Function(entityGroup) CType(entityGroup, TriangleGroup).EdgeColorArgb,
                Sub(entityGroup, value) CType(entityGroup, TriangleGroup).EdgeColorArgb = value,
                colorArgb,
                TranslateDrawView("Command.ChangeTriangleEdgeColor"))
        End If
    End Sub

    ''' <summary>
    ''' Active lives on the common group type, so the getter and setter need no cast to
    ''' SurfaceGroup, unlike the other surface properties.
    ''' </summary>
    Private Sub ApplySurfaceActiveState(groupIndex As Integer, active As Boolean)
        If _proyecto Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Superficies.Groups.Count Then Exit Sub

        If _proyecto.Superficies.Groups(groupIndex).Active <> active Then
            MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
                _proyecto,
                TipoEntidad.Superficie,
                New Integer() {groupIndex},
                Function(entityGroup) entityGroup.Active,
                Sub(entityGroup, value) entityGroup.Active = value,
                active,
                TranslateDrawView("Command.ChangeActiveState"))
        End If
    End Sub

    ''' <summary>
    ''' Sets a surface line width. Zero and negative widths are ignored.
    ''' </summary>
    Private Sub ApplySurfaceLineWidth(groupIndex As Integer, lineWidth As Integer)
        If _proyecto Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Superficies.Groups.Count Then Exit Sub
        ' The value is handed on as Long through CLng, so the generic value type matches the
        ' getter of SurfaceGroup.LineWidth.
        If lineWidth <= 0 Then Exit Sub

        If _proyecto.Superficies.Groups(groupIndex).LineWidth <> lineWidth Then
            MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
                _proyecto,
                TipoEntidad.Superficie,
                New Integer() {groupIndex},
                Function(entityGroup) CType(entityGroup, SurfaceGroup).LineWidth,
                Sub(entityGroup, value) CType(entityGroup, SurfaceGroup).LineWidth = value,
                CLng(lineWidth),
                TranslateDrawView("Command.ChangeLineWidth"))
        End If
    End Sub

    ''' <summary>
    ''' Live preview of an assay scale on the left or right display: it mutates the settings in
    ''' place with no command, and redraws.
    ''' </summary>
    Private Sub PreviewSondeoAssayScale(groupIndex As Integer, useRightDisplay As Boolean, value As Double)
        If _proyecto Is Nothing Then Exit Sub
        If _proyecto.Sondeos Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Sondeos.Groups.Count Then Exit Sub
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value <= 0 Then Exit Sub

        Dim sondeoGroup = _proyecto.Sondeos.Groups(groupIndex)
        If sondeoGroup Is Nothing Then Exit Sub

        ' Makes sure both assay display objects exist before one is picked by useRightDisplay.
        sondeoGroup.EnsureAssayDisplaySettings()
        Dim display As SondeoAssayDisplaySettings = If(useRightDisplay, sondeoGroup.RightAssayDisplay, sondeoGroup.LeftAssayDisplay)
        If display Is Nothing Then Exit Sub

        ' Written directly on the shared display object, so the project holds the previewed value
        ' until another change replaces it.
        display.ScaleValueForTenMetres = value
        _frm?.RefrescarDibujo()
        ScheduleSondeoPreview3D()
    End Sub

    ''' <summary>
    ''' Live preview counterpart of ApplySondeoLithologyWidth. It writes the width straight into the
    ''' group, redraws 2D and queues a 3D refresh.
    ''' </summary>
    Private Sub PreviewSondeoLithologyWidth(groupIndex As Integer, lithologyWidth As Double)
        If _proyecto Is Nothing Then Exit Sub
        If _proyecto.Sondeos Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Sondeos.Groups.Count Then Exit Sub
        If Double.IsNaN(lithologyWidth) OrElse Double.IsInfinity(lithologyWidth) OrElse lithologyWidth <= 0 Then Exit Sub

        Dim group = _proyecto.Sondeos.Groups(groupIndex)
        group.LithologyWidth = lithologyWidth
        _frm?.RefrescarDibujo()
        ScheduleSondeoPreview3D()
    End Sub

    ''' <summary>
    ''' Throttles 3D preview refreshes: callers only set the pending flag, and the timer does the
    ''' work on its next tick.
    ''' </summary>
    Private Sub ScheduleSondeoPreview3D()
        _sondeoPreview3DPending = True
        If _sondeoPreview3DTimer Is Nothing Then
            ' The timer is created lazily on first use and bound to this control's Dispatcher at
            ' Background priority, so ticks run on the UI thread after pending input and
            ' rendering. The handler is attached only once, together with creation.
            _sondeoPreview3DTimer = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.Background, Dispatcher)
            _sondeoPreview3DTimer.Interval = TimeSpan.FromMilliseconds(80)
            AddHandler _sondeoPreview3DTimer.Tick, AddressOf SondeoPreview3DTimer_Tick
        End If

        ' Restarting an already running timer is avoided, so repeated calls within the 80 ms
        ' interval do not push the refresh further back.
        If Not _sondeoPreview3DTimer.IsEnabled Then
            _sondeoPreview3DTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Example: three previews within 80 ms set the flag three times. The first tick clears it and
    ''' refreshes once, and the next tick finds nothing pending and stops the timer.
    ''' </summary>
    Private Sub SondeoPreview3DTimer_Tick(sender As Object, e As EventArgs)
        If Not _sondeoPreview3DPending Then
            _sondeoPreview3DTimer.Stop()
            Exit Sub
        End If

        ' The flag is cleared before the refresh, so a preview raised during the refresh is picked
        ' up on the following tick.
        _sondeoPreview3DPending = False
        View3D?.RefreshPreviewFromProject()
    End Sub

    ''' <summary>
    ''' Thin wrappers like this one reuse ApplySondeoBooleanProperty, passing lambdas for the
    ''' property and a translation key.
    ''' </summary>
    Private Sub ApplySondeoActiveState(groupIndex As Integer, active As Boolean)
        ApplySondeoBooleanProperty(
            groupIndex,
            Function(group) group.Active,
            Sub(group, value) group.Active = value,
            active,
            "Command.ChangeActiveState")
    End Sub

    Private Sub ApplySondeoDrawAssays(groupIndex As Integer, value As Boolean)
        ApplySondeoBooleanProperty(
            groupIndex,
            Function(group) group.DrawAssays,
            Sub(group, newValue) group.DrawAssays = newValue,
            value,
            "Command.ChangeSondeoAssays")
    End Sub

    ''' <summary>
    ''' Chooses which assay field the left or right display shows. An empty string or the translated
    ''' "not selected" label disables the display instead.
    ''' </summary>
    Private Sub ApplySondeoAssayField(groupIndex As Integer, useRightDisplay As Boolean, selectedValue As String)
        If _proyecto Is Nothing Then Exit Sub
        If _proyecto.Sondeos Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Sondeos.Groups.Count Then Exit Sub

        Dim sondeoGroup = _proyecto.Sondeos.Groups(groupIndex)
        sondeoGroup.EnsureAssayDisplaySettings()

        Dim noSelectedValue As String = TranslateDrawView("Property.NotSelected")
        Dim normalizedSelection As String = If(selectedValue, "").Trim()
        ' The label is compared with a culture-sensitive comparison because it comes from the
        ' translation table, while field names below are matched ignoring case.
        Dim shouldDisable As Boolean = normalizedSelection = "" OrElse String.Equals(normalizedSelection, noSelectedValue, StringComparison.CurrentCulture)

        Dim originalDisplay As SondeoAssayDisplaySettings = If(useRightDisplay, sondeoGroup.RightAssayDisplay, sondeoGroup.LeftAssayDisplay)
        ' Edits go to a clone, so the live settings stay untouched until the command is executed.
        Dim updatedDisplay As SondeoAssayDisplaySettings = originalDisplay.Clone()
        If shouldDisable Then
            ' Disabling an already disabled display is a no-op.
            If Not originalDisplay.Enabled Then Exit Sub
            updatedDisplay.Enabled = False
        Else
            Dim fieldDef = sondeoGroup.AssayFields.FirstOrDefault(Function(item) String.Equals(item.Name, normalizedSelection, StringComparison.OrdinalIgnoreCase))
            ' An unknown field name means the choice no longer matches the group's AssayFields.
            ' The interface is refreshed and no command is issued.
            If fieldDef Is Nothing Then
                RefreshProjectInterface()
                Exit Sub
            End If

            Dim fieldChanged = Not String.Equals(originalDisplay.FieldName, fieldDef.Name, StringComparison.OrdinalIgnoreCase)
            ' Re-selecting the field that is already shown and enabled does nothing. Enabling a
            ' disabled display with the same field still goes ahead, but keeps its previous
            ' limits.
            If originalDisplay.Enabled AndAlso Not fieldChanged Then Exit Sub

            updatedDisplay.Enabled = True
            updatedDisplay.FieldName = fieldDef.Name
            ' A different field invalidates the old range, cutoff and scale, so they are zeroed
            ' and IsInitialized is cleared before the statistics update sees the copy.
            If fieldChanged Then
                updatedDisplay.IsInitialized = False
                updatedDisplay.MinimumValue = 0.0R
                updatedDisplay.MaximumValue = 0.0R
                updatedDisplay.SubtractValue = 0.0R
                updatedDisplay.UpperCutoff = 0.0R
                updatedDisplay.ScaleValueForTenMetres = 0.0R
            End If

            UpdateSondeoAssayStatistics(groupIndex, updatedDisplay)
        End If

        Dim newLegend As LegendDefinition = Nothing
        ' The legend name is derived from the group and the updated copy. A display being disabled
        ' keeps newLegend as Nothing.
        Dim newLegendName As String = SondeoAssayLegends.GetLegendName(_proyecto.Sondeos.Groups(groupIndex), updatedDisplay, Nothing, Nothing)
        If updatedDisplay.Enabled AndAlso Not String.IsNullOrWhiteSpace(newLegendName) Then
            newLegend = RMFreeCore.IO.Xml.LegendsXmlReader.LoadLegendDefinition(RMFreeCore.Common.RecMinPaths.AppDrawPath, newLegendName)
            ' Only numeric legends are kept. A non-numeric definition is treated the same as
            ' having no legend.
            If newLegend IsNot Nothing AndAlso Not newLegend.IsNumeric Then newLegend = Nothing
        End If

        ' The display settings and the legend go into one command, so both are applied together by
        ' EjecutarComando.
        Dim command = New MelviLor.SondeoAssayFieldChangeCommand(_proyecto, groupIndex, useRightDisplay, updatedDisplay, newLegend, TranslateDrawView("Command.ChangeAssayField"))
        _proyecto.EjecutarComando(command)
    End Sub

    ''' <summary>
    ''' Assigns a named legend to the left or right assay display. It only acts when that display
    ''' already has a field and the legend loads as numeric.
    ''' </summary>
    Private Sub ApplySondeoAssayLegend(groupIndex As Integer, useRightDisplay As Boolean, legendName As String)
        If _proyecto Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Sondeos.Groups.Count Then Exit Sub

        Dim normalizedLegendName As String = If(legendName, "").Trim()
        If normalizedLegendName = "" Then Exit Sub

        Dim sondeo = _proyecto.Sondeos.Groups(groupIndex)
        ' Compatibility is checked before the display is read, because the field name tested below
        ' comes from that display.
        EnsureSondeoAssayFieldCompatibility(sondeo)
        Dim display = If(useRightDisplay, sondeo.RightAssayDisplay, sondeo.LeftAssayDisplay)
        If String.IsNullOrWhiteSpace(display.FieldName) Then Exit Sub

        Dim newLegend = RMFreeCore.IO.Xml.LegendsXmlReader.LoadLegendDefinition(RMFreeCore.Common.RecMinPaths.AppDrawPath, normalizedLegendName)
        If newLegend Is Nothing OrElse Not newLegend.IsNumeric Then Exit Sub

        Dim command As MelviLor.SondeoLegendAssignmentCommand = Nothing
        ' TryCreate can decline to build a command, for example when nothing would change. In that
        ' case nothing is executed.
        If Not MelviLor.SondeoLegendAssignmentCommand.TryCreate(_proyecto, groupIndex, useRightDisplay, normalizedLegendName, newLegend, TranslateDrawView("Command.ChangeAssayLegend"), command) Then Exit Sub

        _proyecto.EjecutarComando(command)
    End Sub

    ''' <summary>
    ''' Like the lithology width, the collar colour is saved as a preference whether or not the
    ''' group's value differs.
    ''' </summary>
    Private Sub ApplySondeoStartColor(groupIndex As Integer, colorArgb As Integer)
        If _proyecto Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Sondeos.Groups.Count Then Exit Sub

        Dim sondeoGroup = _proyecto.Sondeos.Groups(groupIndex)
        _sondeoAppearancePreferences.SaveCollarColor(colorArgb)
        If sondeoGroup.ColorArgbInicio <> colorArgb Then
            MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
                _proyecto,
                TipoEntidad.Sondeo,
                New Integer() {groupIndex},
                Function(entityGroup) CType(entityGroup, SondeoGroup).ColorArgbInicio,
                Sub(entityGroup, value) CType(entityGroup, SondeoGroup).ColorArgbInicio = value,
                colorArgb,
                TranslateDrawView("Command.ChangeCollarColor"))
        End If
    End Sub

    ''' <summary>
    ''' Shared path for Boolean sondeo flags: the caller's typed getter and setter are wrapped in
    ''' lambdas that cast the untyped group that ChangeProperty passes around.
    ''' </summary>
    Private Sub ApplySondeoBooleanProperty(groupIndex As Integer,
                                           getter As Func(Of SondeoGroup, Boolean),
                                           setter As Action(Of SondeoGroup, Boolean),
                                           newValue As Boolean,
                                           descriptionKey As String)
        ' A missing getter or setter makes the call a silent no-op.
        If _proyecto Is Nothing OrElse getter Is Nothing OrElse setter Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Sondeos.Groups.Count Then Exit Sub

        Dim sondeoGroup = _proyecto.Sondeos.Groups(groupIndex)
        ' ChangeProperty is called only when the value actually flips.
        If getter(sondeoGroup) <> newValue Then
            MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
                _proyecto,
                TipoEntidad.Sondeo,
                New Integer() {groupIndex},
                Function(entityGroup) getter(CType(entityGroup, SondeoGroup)),
                Sub(entityGroup, value) setter(CType(entityGroup, SondeoGroup), value),
                newValue,
                TranslateDrawView(descriptionKey))
        End If
    End Sub

    ''' <summary>
    ''' Toggles the lithology column through the shared Boolean path.
    ''' </summary>
    Private Sub ApplySondeoDrawLithology(groupIndex As Integer, value As Boolean)
        ApplySondeoBooleanProperty(
            groupIndex,
            Function(group) group.DrawLithology,
            Sub(group, newValue) group.DrawLithology = newValue,
            value,
            "Command.ChangeSondeoLithology")
    End Sub

    ''' <summary>
    ''' Toggles the drill-hole axis line through the shared Boolean path.
    ''' </summary>
    Private Sub ApplySondeoDrawAxis(groupIndex As Integer, value As Boolean)
        ApplySondeoBooleanProperty(
            groupIndex,
            Function(group) group.DrawAxis,
            Sub(group, newValue) group.DrawAxis = newValue,
            value,
            "Command.ChangeSondeoAxis")
    End Sub

    ''' <summary>
    ''' Sets a surface line type code. Out-of-range codes are ignored rather than clamped.
    ''' </summary>
    Private Sub ApplySurfaceLineType(groupIndex As Integer, lineType As Integer)
        If _proyecto Is Nothing Then Exit Sub
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Superficies.Groups.Count Then Exit Sub
        ' Only codes 0 through 6 are accepted, so for example 7 or -1 leaves the group unchanged.
        If lineType < 0 OrElse lineType > 6 Then Exit Sub

        If _proyecto.Superficies.Groups(groupIndex).LineType <> lineType Then
            MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
                _proyecto,
                TipoEntidad.Superficie,
                New Integer() {groupIndex},
                Function(entityGroup) CType(entityGroup, SurfaceGroup).LineType,
                Sub(entityGroup, value) CType(entityGroup, SurfaceGroup).LineType = value,
                CLng(lineType),
                TranslateDrawView("Command.ChangeLineType"))
        End If
    End Sub

End Class
