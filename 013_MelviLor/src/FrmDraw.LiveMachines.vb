' Drives three canvas features of the drawing form: the linear-geometry context menu and its
' preview drawing, live machine markers, and the entry points of measurement and dimension mode.
' The linear parts share one session state: _linearSession, _linearFinishPoint, _linearPreview,
' _linearExtraTurns, _linearFullPreview and _linearBusy. The menu reads that state each time it is
' fetched, and the spiral commands change it. Live machine notifications are moved to the UI
' thread before they repaint, and the paint and mouse handlers read the same marker list.
' Measurement begins by resetting dimension state and other editing modes, then routes
' _measurement events into repaint, result updates and MeasurementStateChanged.
Imports GalvaRo.Lines
Imports GalvaRo.Annotations
Imports RMFreeCore
Imports RMFreeCore.Localization
Imports RMFreeCore.Localization.LocalizationService
Imports GarmeRen

Partial Public Class FrmDraw
    Inherits System.Windows.Forms.Form

#Region "Campos y Constantes"

    ''' <summary>
    ''' Set by the ItemClicked handler when the add-spiral or remove-spiral item is clicked. The
    ''' Closing handler then reads it and resets it, so the menu stays open for repeated spiral
    ''' clicks.
    ''' </summary>
    Private _linearKeepSpiralMenu As Boolean

    ''' <summary>
    ''' Builds the menu once and, on every call, recomputes item text and enabled state from the
    ''' current session. Items are addressed by index in the order they are added: 0 Draw, 1 Undo
    ''' point, 2 Restart, 3 Add spiral, 4 Remove spiral. Reordering the Add calls would break every
    ''' index below.
    ''' </summary>
    Private Function GetLinearContextMenu() As ContextMenuStrip
        If _linearContextMenu Is Nothing Then
            Dim linearMenu As New ContextMenuStrip(components)
            AddHandler linearMenu.Items.Add(T("LinearGeometry", "Draw")).Click,
                Sub() FinishLinearGeometry()
            AddHandler linearMenu.Items.Add(T("LinearGeometry", "UndoPoint")).Click,
                Sub() UndoLinearPoint()
            AddHandler linearMenu.Items.Add(T("LinearGeometry", "Restart")).Click,
                Sub() ResetLinearGeometry()
            ' The text built here shows 0 turns. It is rewritten with the current count on every
            ' call further down.
            AddHandler linearMenu.Items.Add(
                T("LinearGeometry", "AddSpiral", 0)).Click, Sub() ChangeLinearSpiral(1)
            AddHandler linearMenu.Items.Add(
                T("LinearGeometry", "RemoveSpiral")).Click, Sub() ChangeLinearSpiral(-1)
            ' ItemClicked is raised before Closing, so the flag is already set when the Closing
            ' handler checks it.
            AddHandler linearMenu.ItemClicked,
                Sub(s, e) _linearKeepSpiralMenu =
                          e.ClickedItem Is linearMenu.Items(3) OrElse
                          e.ClickedItem Is linearMenu.Items(4)
            ' The close is cancelled only when an item click closes the menu and the flag is set.
            ' The flag is cleared in every case, so clicking outside or pressing Escape still
            ' closes the menu.
            AddHandler linearMenu.Closing,
                Sub(sender, e)
                    If e.CloseReason =
                       ToolStripDropDownCloseReason.ItemClicked AndAlso
                       _linearKeepSpiralMenu Then
                        e.Cancel = True
                    End If
                    _linearKeepSpiralMenu = False
                End Sub
            _linearContextMenu = linearMenu
        End If
        ' True when the pending finish point matches the last station within 1e-8 on both axes.
        ' For example, last (10, 5) and finish (10, 5.000000001) count as the same point.
        Dim reactivatesSamePoint = False
        If IsDrawingLinearGeometry AndAlso
           _linearFinishPoint.HasValue AndAlso _linearSession.CanFinish Then
            Dim last = _linearSession.Stations.Last().Point
            Dim finish = _linearFinishPoint.Value
            reactivatesSamePoint = Math.Abs(last.X - finish.X) < 0.00000001 AndAlso
                                   Math.Abs(last.Y - finish.Y) < 0.00000001
        End If
        ' Draw requires drawing mode and no busy operation. It then needs one of three cases: the
        ' finish point repeats the last station, the session can finish with no pending finish
        ' point, or there is at least one station plus a preview and a finish point.
        _linearContextMenu.Items(0).Enabled =
            IsDrawingLinearGeometry AndAlso Not _linearBusy AndAlso
            (
                reactivatesSamePoint OrElse
                (_linearSession.CanFinish AndAlso Not _linearFinishPoint.HasValue) OrElse
                (_linearSession.Stations.Count > 0 AndAlso
                 Not _linearPreview Is Nothing AndAlso _linearFinishPoint.HasValue)
            )
        _linearContextMenu.Items(1).Enabled =
            IsDrawingLinearGeometry AndAlso _linearSession.Stations.Count > 0 AndAlso
            Not _linearBusy
        ' Add spiral is offered only when a zero-turn preview from the finish point produces a
        ' circle center. An ArgumentException from Preview just means the option is unavailable.
        Dim spiralPreviewAvailable As Boolean = False
        If IsDrawingLinearGeometry AndAlso
           Not _linearBusy AndAlso
           _linearFinishPoint.HasValue AndAlso _linearSession.CanFinish Then
            Try
                spiralPreviewAvailable = _linearSession.Preview(
                    _linearFinishPoint.Value, _linearParameters, 0).CircleCenter.HasValue
            Catch e As ArgumentException
                spiralPreviewAvailable = False
            End Try
        End If
        _linearContextMenu.Items(3).Text =
            T("LinearGeometry", "AddSpiral", _linearExtraTurns)
        _linearContextMenu.Items(3).Enabled = spiralPreviewAvailable
        ' Remove spiral needs at least one extra turn to remove.
        _linearContextMenu.Items(4).Enabled =
            IsDrawingLinearGeometry AndAlso Not _linearBusy AndAlso
            _linearExtraTurns > 0
        Return _linearContextMenu
    End Function

    ''' <summary>
    ''' Applies a turn change of +1 or -1. A result below zero is ignored, e.g. 0 plus -1 returns
    ''' with nothing changed. The new count and preview are stored only after the preview call
    ''' succeeds. On ArgumentException the exception message is used as the localization key, and
    ''' the previous turns and preview remain.
    ''' </summary>
    Private Sub ChangeLinearSpiral(change As Integer)
        If Not IsDrawingLinearGeometry OrElse _linearBusy OrElse
           Not _linearFinishPoint.HasValue Then Return
        Dim turns = _linearExtraTurns + change
        If turns < 0 Then Return
        Try
            Dim preview = If(_linearFullPreview,
                _linearSession.PreviewUniform(
                    _linearFinishPoint.Value, _linearParameters, turns),
                _linearSession.Preview(
                    _linearFinishPoint.Value, _linearParameters, turns))
            _linearExtraTurns = turns
            _linearPreview = preview
            pnlCanvas.Invalidate()
            PublishLinearPreview()
            RaiseEvent LinearGeometryMessage(
                T("LinearGeometry", "ManualSpirals", turns))
        Catch e As ArgumentException
            RaiseEvent LinearGeometryMessage(T("LinearGeometry", e.Message))
        End Try
        ' Refreshes the menu so one held open by the Closing handler shows the new count and the
        ' updated enabled states.
        GetLinearContextMenu()
    End Sub

    ''' <summary>
    ''' Clears the finish point, the preview and the spiral count, so the next preview starts again
    ''' from zero extra turns.
    ''' </summary>
    Private Sub UndoLinearPoint()
        If _linearBusy Then Return
        _linearSession?.UndoPoint()
        _linearPreview = Nothing
        _linearFinishPoint = Nothing
        _linearFullPreview = False
        pnlCanvas.Invalidate()
        _linearExtraTurns = 0
        PublishLinearPreview()
    End Sub

    ''' <summary>
    ''' Has two modes. Outside drawing mode it paints the shared preview: a solid axis plus an
    ''' outline in the preview's own color. In drawing mode it paints the committed stations merged
    ''' with the current preview.
    ''' </summary>
    Private Sub DrawLinearPreview(g As Graphics)
        If Not IsDrawingLinearGeometry Then
            If _sharedLinearPreview Is Nothing Then Return
            Using pen = New Pen(
                If(_darkMode, Color.LimeGreen, Color.DarkGreen), 2),
                  outline = New Pen(Color.FromArgb(_sharedLinearPreview.ColorArgb), 1)
                For Each segment In _sharedLinearPreview.Axis
                    g.DrawLine(pen, EditProjectPoint(segment.StartPoint),
                               EditProjectPoint(segment.EndPoint))
                Next
                For Each segment In _sharedLinearPreview.Outline
                    g.DrawLine(outline, EditProjectPoint(segment.StartPoint),
                               EditProjectPoint(segment.EndPoint))
                Next
            End Using
            Return
        End If
        ' Works on a copy of the stations. A full preview replaces all committed stations.
        ' Otherwise the last committed station is removed before the preview stations are
        ' appended.
        Dim stations = _linearSession.Stations.ToList()
        If Not _linearPreview Is Nothing Then
            If _linearFullPreview Then stations.Clear()
            If stations.Count > 0 Then stations.RemoveAt(stations.Count - 1)
            stations.AddRange(_linearPreview.Stations)
        End If
        ' Only the leftmost and rightmost profile points by lateral offset are drawn, as the two
        ' outer edges.
        Dim profile = LinearGeometryGenerator.Profile(_linearParameters)
        Dim leftSection = profile.MinBy(Function(p) p.Lateral)
        Dim rightSection = profile.MaxBy(Function(p) p.Lateral)
        Using pen = New Pen(
                If(_darkMode, Color.LimeGreen, Color.DarkGreen), 2),
              outline As New Pen(
                  Color.FromArgb(_linearParameters.SurfaceColorArgb), 1)
            outline.DashStyle = Drawing2D.DashStyle.Dash
            If Not _linearPreview Is Nothing AndAlso
                _linearPreview.CircleCenter.HasValue Then
                ' Dotted circle of the turn radius, scaled by zoom to screen pixels and centered
                ' on the preview's circle center.
                Dim c = EditProjectPoint(_linearPreview.CircleCenter.Value)
                Dim radius =
                    CSng(_linearParameters.TurnRadius * ViewportState.Zoom)
                Using radiusPen As New Pen(
                    If(_darkMode, Color.Gray, Color.Silver), 1) With {
                        .DashStyle = Drawing2D.DashStyle.Dot}
                    g.DrawEllipse(radiusPen, c.X - radius, c.Y - radius,
                                  2 * radius, 2 * radius)
                End Using
            End If
            ' Each consecutive pair of stations draws one axis segment and two dashed edge
            ' segments. With fewer than two stations, nothing is drawn here.
            For i As Integer = 1 To stations.Count - 1
                g.DrawLine(pen, EditProjectPoint(stations(i - 1).Point),
                           EditProjectPoint(stations(i).Point))
                For Each section In {leftSection, rightSection}
                    Dim previous = LinearGeometryGenerator.SectionPosition(
                        stations(i - 1), section, _linearParameters.VerticalSections)
                    Dim current = LinearGeometryGenerator.SectionPosition(
                        stations(i), section, _linearParameters.VerticalSections)
                    g.DrawLine(outline, EditProjectPoint(previous),
                               EditProjectPoint(current))
                Next
            Next
            ' Cross-section lines are drawn at every VerticalSections-th station except the last.
            ' For example, with VerticalSections = 4 and 10 stations, lines go at indices 0, 4 and
            ' 8.
            For Each station In stations.Where(
                    Function(_s, i) i < stations.Count - 1 AndAlso
                                    i Mod _linearParameters.VerticalSections = 0)
                Dim left = LinearGeometryGenerator.SectionPosition(
                    station, leftSection, _linearParameters.VerticalSections)
                Dim right = LinearGeometryGenerator.SectionPosition(
                    station, rightSection, _linearParameters.VerticalSections)
                g.DrawLine(outline, EditProjectPoint(left),
                           EditProjectPoint(right))
            Next
            ' The hover marker appears only before the first station, or in Uniform slope mode
            ' (where points snap). It is a square when snapped to an anchor and a circle otherwise.
            If _linearHover.HasValue AndAlso
               (_linearSession.Stations.Count = 0 OrElse
                _linearParameters.SlopeMode = LinearSlopeMode.Uniform) Then
                Dim screen = EditProjectPoint(_linearHover.Value)
                If _linearAnchorSnapped Then
                    g.DrawRectangle(pen, screen.X - 5, screen.Y - 5, 10, 10)
                Else
                    g.DrawEllipse(pen, screen.X - 4, screen.Y - 4, 8, 8)
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Can be called from any thread: it re-posts itself to the UI thread with BeginInvoke and
    ''' returns. When the project is gone or has no machines, the tooltip is cleared so no stale
    ''' text remains.
    ''' </summary>
    Private Sub OnLiveMachinesChanged()
        If IsDisposed OrElse Disposing Then Return
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf OnLiveMachinesChanged))
            Return
        End If
        If Proyecto Is Nothing OrElse Proyecto.LiveMachines.Count = 0 Then
            _liveMachineTipText = ""
            _liveMachineTip.SetToolTip(pnlCanvas, "")
        End If
        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' Returns False when projection overflows or yields a non-finite coordinate. Callers should
    ''' use point only when True is returned.
    ''' </summary>
    Private Function ProjectLiveMachine(
            marker As LiveMachineMarker, ByRef point As PointF) As Boolean
        Try
            point = EditProjectPoint(marker.Position)
            Return IsFinite(point.X) AndAlso
                   IsFinite(point.Y)
        Catch e As OverflowException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only acts in the XY view. It centers the view on the bounding box of all markers and sets
    ''' zoom so the larger extent, times 1.25, fits the smaller client dimension. The span has a
    ''' floor of 100, so a single marker in a 800x600 panel gets zoom 600/125 = 4.8. Markers
    ''' spanning 400 by 200 get 600/500 = 1.2.
    ''' </summary>
    Public Sub FocusLiveMachines()
        If Proyecto Is Nothing OrElse Proyecto.LiveMachines.Count = 0 OrElse
           ViewportState.TipoVista <> TipoVista.XY Then Return
        Dim positions = Proyecto.LiveMachines.
            Select(Function(marker) marker.Position).ToArray()
        Dim minX = positions.Min(Function(p) p.X)
        Dim maxX = positions.Max(Function(p) p.X)
        Dim minY = positions.Min(Function(p) p.Y)
        Dim maxY = positions.Max(Function(p) p.Y)
        With ViewportState
            .OrigenX = (minX + maxX) / 2
            .OrigenY = (minY + maxY) / 2
            .OffsetX = pnlCanvas.ClientSize.Width / 2
            .OffsetY = pnlCanvas.ClientSize.Height / 2
            Dim span = Math.Max(Math.Max(maxX - minX, maxY - minY), 100)
            .Zoom = Math.Max(0.000001, Math.Min(
                pnlCanvas.ClientSize.Width,
                pnlCanvas.ClientSize.Height) / (span * 1.25))
        End With
        pnlCanvas.Invalidate()
    End Sub

    ''' <summary>
    ''' All trails are drawn before any symbol, so symbols and labels sit on top of every trail.
    ''' </summary>
    Private Sub DrawLiveMachines(g As Graphics)
        For Each marker In Proyecto.LiveMachines
            If marker.Trail.Count < 2 Then Continue For
            Dim history = marker.Trail.
                Select(Function(p) EditProjectPoint(p)).
                Where(Function(p) IsFinite(p.X) AndAlso
                                  IsFinite(p.Y)).ToArray()
            ' Segment alpha rises along the trail as 40 + 150·i/n. For a 5-point trail, segment 1
            ' gets 70 and segment 4 gets 160, so older segments are fainter. Filtered non-finite
            ' points make their neighbors join directly.
            For i = 1 To history.Length - 1
                Using pen = New Pen(
                    Color.FromArgb(CInt(40 + 150 * i / history.Length),
                                   LiveMachineIcons.MarkerColor(marker)), 2)
                    g.DrawLine(pen, history(i - 1), history(i))
                End Using
            Next
        Next
        For Each marker In Proyecto.LiveMachines
            Dim p As PointF
            ' Markers are skipped when their projection fails or falls beyond 100 px left or
            ' right, or 60 px above or below, the panel. The margins keep partly visible symbols
            ' and labels drawn.
            If Not ProjectLiveMachine(marker, p) OrElse
               p.X < -100 OrElse p.Y < -60 OrElse
               p.X > pnlCanvas.Width + 100 OrElse
               p.Y > pnlCanvas.Height + 60 Then Continue For
            ' Heading is the screen delta from the second-to-last trail point to the current
            ' position. Without a trail, GetSymbol receives zero for both components.
            Dim dx = 0.0
            Dim dy = 0.0
            If marker.Trail.Count > 1 Then
                Dim previous = EditProjectPoint(
                    marker.Trail(marker.Trail.Count - 2))
                dx = p.X - previous.X
                dy = p.Y - previous.Y
            End If
            Dim half = CSng(marker.SymbolSize / 2)
            g.DrawImage(LiveMachineIcons.GetSymbol(marker, dx, dy),
                        p.X - half, p.Y - half,
                        CSng(marker.SymbolSize), CSng(marker.SymbolSize))
            ' The label is centered under the symbol on a dark translucent box with 3 px
            ' horizontal padding.
            Dim text = g.MeasureString(marker.Name, pnlCanvas.Font)
            Using label = New SolidBrush(
                Color.FromArgb(220, 25, 30, 35))
                g.FillRectangle(label, p.X - text.Width / 2 - 3,
                                p.Y + half, text.Width + 6, text.Height + 2)
            End Using
            g.DrawString(marker.Name, pnlCanvas.Font, Brushes.White,
                         p.X - text.Width / 2, p.Y + half + 1)
        Next
    End Sub

    ''' <summary>
    ''' Hit-tests each symbol's square with 2 px of tolerance, and the first marker in list order
    ''' wins. The tooltip is reset only when the text changes, not on every mouse move.
    ''' </summary>
    Private Sub LiveMachineMouseMove(sender As Object, e As MouseEventArgs) _
        Handles pnlCanvas.MouseMove
        Dim text = ""
        If Not Proyecto Is Nothing Then
            For Each marker In Proyecto.LiveMachines
                Dim p As PointF
                If ProjectLiveMachine(marker, p) AndAlso
                   Math.Abs(p.X - e.X) <= marker.SymbolSize / 2 + 2 AndAlso
                   Math.Abs(p.Y - e.Y) <= marker.SymbolSize / 2 + 2 Then
                    text = marker.Information
                    Exit For
                End If
            Next
        End If
        If text <> _liveMachineTipText Then
            _liveMachineTipText = text
            _liveMachineTip.SetToolTip(pnlCanvas, text)
        End If
    End Sub

    Private Sub DisposeLiveMachineTip(sender As Object, e As EventArgs) _
        Handles MyBase.Disposed
        _liveMachineTip.Dispose()
    End Sub

    '----------------------------------------------------------------------
    ' Herramienta de medición (MODO MEDICIÓN)
    '----------------------------------------------------------------------

    Private _measurementSnap As SnapEngine

    ''' <summary>
    ''' Pending result, label placement and chosen mode of a dimension. BeginMeasurement and
    ''' CancelMeasurement clear all three.
    ''' </summary>
    Private _dimensionPending As PointMeasurementResult
    Private _dimensionPlacement As Point3D?
    Private _dimensionMode As DimensionMode?

    ''' <summary>
    ''' Returns Nothing whenever measurement is inactive, even if _dimensionMode still holds a
    ''' value.
    ''' </summary>
    Public ReadOnly Property ActiveDimensionMode As DimensionMode?
        Get
            If Not IsMeasuring Then Return Nothing
            Return _dimensionMode
        End Get
    End Property

    ''' <summary>
    ''' Activates measurement with the requested dimension mode.
    ''' </summary>
    Public Sub BeginDimension(mode As DimensionMode)
        ' PointToPoint is ignored here. BeginMeasurement must run before the mode is set because
        ' it clears _dimensionMode. IsMeasuring is checked afterwards because BeginMeasurement
        ' returns early without a project or in the 3D view.
        If mode = DimensionMode.PointToPoint Then Return
        BeginMeasurement()
        If Not IsMeasuring Then Return
        _dimensionMode = mode
        MeasurementChanged()
    End Sub

    ''' <summary>
    ''' Requires _dimensionMode to have a value. The label axes depend on the view: XY uses X across
    ''' and Y up, YZ uses Y across and Z up, and any other view uses X across and Z up.
    ''' </summary>
    Private Function DimensionPreview(
            result As PointMeasurementResult) As DimensionGeometry
        Dim preview = DimensionOperations.Build(
            result, ViewportState.TipoVista, _dimensionMode.Value, Nothing,
            _dimensionPlacement)
        Dim horizontal As New Point3D(
            If(ViewportState.TipoVista = TipoVista.YZ, 0, 1),
            If(ViewportState.TipoVista = TipoVista.YZ, 1, 0), 0)
        Dim vertical As New Point3D(
            0, If(ViewportState.TipoVista = TipoVista.XY, 1, 0),
            If(ViewportState.TipoVista <> TipoVista.XY, 1, 0))
        Return DimensionOperations.PlaceLabel(
            preview, Function(p) CType(WorldToScreen(p), PointF), horizontal, vertical)
    End Function

    ''' <summary>Se dispara cuando cambia el estado o el resultado de la medición.</summary>
    Public Event MeasurementStateChanged As MeasurementStateChangedEventHandler

    ''' <summary><c>True</c> si el modo medición está activo.</summary>
    Public ReadOnly Property IsMeasuring As Boolean
        Get
            Return _measurement.IsActive
        End Get
    End Property

    ''' <summary>Activa el modo medición (el formulario ya existe).</summary>
    Public Sub BeginMeasurement()
        ' Order matters. Dimension state is cleared, then the other editing modes are shut down,
        ' and a SnapEngine is built for the current project before _measurement.Begin starts.
        If Proyecto Is Nothing OrElse ViewportState.TipoVista = TipoVista.D3 Then Return
        _dimensionPending = Nothing
        _dimensionPlacement = Nothing
        _dimensionMode = Nothing
        ' MODO MEDICIÓN: desactivar el resto de modos
        PrepareElementEditing()
        CancelBenchedSurfaceVertexSelection(False)
        Proyecto.ElementEditor.Deactivate()
        _measurementSnap = New SnapEngine(Proyecto)
        _measurement.Begin()
        pnlCanvas.Cursor = Cursors.Cross
        pnlCanvas.Focus()
    End Sub

    ''' <summary>Cancela el modo medición.</summary>
    Public Sub CancelMeasurement()
        ' Dimension state is cleared before _measurement.Cancel, so any handler it triggers
        ' already sees the reset state.
        _dimensionPending = Nothing
        _dimensionPlacement = Nothing
        _dimensionMode = Nothing
        _measurement.Cancel()
        _measurementSnap = Nothing
    End Sub

    ''' <summary>
    ''' The cross cursor is restored to default only once measurement is no longer active. Repaint,
    ''' result update and the public event happen on every change.
    ''' </summary>
    Private Sub MeasurementChanged() Handles _measurement.Changed
        If Not IsMeasuring Then pnlCanvas.Cursor = Cursors.Default
        pnlCanvas.Invalidate()
        UpdateMeasurementResults()
        RaiseEvent MeasurementStateChanged()
    End Sub

    Private Sub MeasurementCompleted() Handles _measurement.Completed
        pnlCanvas.Invalidate()
        UpdateMeasurementResults()
        RaiseEvent MeasurementStateChanged()
    End Sub

#End Region

#Region "Cámara / proyección 2D"

#End Region

#Region "Modo oscuro"

#End Region

End Class
