' Handles the property and tree side of the drawing control. It filters tree nodes by entity type,
' turns raw assay values into numbers and derives display ranges from them, and pushes edits of
' line and entity properties into the current project. Most edits go through
' GroupEditService.ChangeProperty with a getter, a setter and a translated command label, and do
' nothing while _proyecto is Nothing. Draw-order moves snapshot the order before and after the
' move, and register a command only when it changed. Refresh and background methods fan out over
' every pane in _viewPanes and then the main 2D form and 3D view, whose absence is tolerated
' through null-conditional calls.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports GarmeRen

Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl

    ' Multicolor background colors.

#Region "TREE FILTERING"
#End Region

#Region "DRAW"
#End Region

#Region "TREE_FILTERING"
    ''' <summary>
    ''' Acts as a tree filter predicate: anything that is not a NodeVM is hidden, every node passes
    ''' while _tipoFiltroArbol has no value, and otherwise only nodes whose Tipo equals the filter
    ''' type are kept.
    ''' </summary>
    Private Function FiltrarNodoArbol(item As Object) As Boolean
        Dim nodo As NodeVM = TryCast(item, NodeVM)
        If nodo Is Nothing Then
            Return False
        End If

        If Not _tipoFiltroArbol.HasValue Then
            Return True
        End If

        Return nodo.Tipo = _tipoFiltroArbol.Value
    End Function

#End Region

#Region "PROPERTIES"

    ''' <summary>
    ''' Returns True only when value becomes a finite Double; Nothing, DBNull, text that no parse
    ''' accepts, any exception during conversion, NaN and infinity all give False.
    ''' </summary>
    Private Shared Function TryConvertAssayValue(value As Object, ByRef numericValue As Double) As Boolean
        ' The output is reset before any check so an early False never leaves the caller's
        ' previous value in place.
        numericValue = 0.0R
        If value Is Nothing OrElse value Is DBNull.Value Then
            Return False
        End If

        Try
            ' Only the built-in signed integer and floating types are converted directly; anything
            ' else, including unsigned integers, booleans and strings, is turned into invariant
            ' text and parsed.
            If TypeOf value Is Byte OrElse TypeOf value Is Short OrElse TypeOf value Is Integer OrElse TypeOf value Is Long OrElse
               TypeOf value Is Single OrElse TypeOf value Is Double OrElse TypeOf value Is Decimal Then
                numericValue = Convert.ToDouble(value, CultureInfo.InvariantCulture)
            Else
                ' As an example, "1e3" is taken by the first parse as 1000. "1,234.5" fails the
                ' first parse and fails the current-culture parse because NumberStyles.Float
                ' excludes thousands separators, then the third parse takes it as 1234.5. "2,5"
                ' under a culture whose decimal separator is a comma is taken by the second parse
                ' as 2.5.
                Dim text As String = Convert.ToString(value, CultureInfo.InvariantCulture)
                ' Invariant culture is tried first, allowing exponents but not thousands separators,
                ' then the current culture, and only then invariant thousands separators.
                If Not Double.TryParse(text,
                                       NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite _
                                       Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint _
                                       Or NumberStyles.AllowExponent,
                                       CultureInfo.InvariantCulture,
                                       numericValue) Then
                    ' AndAlso short-circuits, so the third parse runs only when the current
                    ' culture also rejects the text; success in either one leaves numericValue
                    ' set.
                    If Not Double.TryParse(text,
                                           NumberStyles.Float,
                                           CultureInfo.CurrentCulture,
                                           numericValue) AndAlso
                       Not Double.TryParse(text, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, numericValue) Then
                        Return False
                    End If
                End If
            End If
        Catch
            Return False
        End Try

        ' A parse can yield NaN from the NaN symbol, and a numeric input can itself be NaN or
        ' infinite; these are rejected here so every True result is usable in arithmetic.
        Return Not Double.IsNaN(numericValue) AndAlso Not Double.IsInfinity(numericValue)
    End Function

#End Region

#Region "EDITION"


    ''' <summary>
    ''' Widens the tree column to at least 340 pixels while the tree panel is visible. It never
    ''' narrows a wider column, and it copies the new width to the project's TreeWidth only when a
    ''' project is loaded.
    ''' </summary>
    Private Sub AdjustTreeWidthForProperties()
        If panelTree.Visibility <> Visibility.Visible Then Return

        Dim requiredWidth As Double = 340.0R

        If colTree.ActualWidth < requiredWidth Then
            colTree.Width = New GridLength(requiredWidth, GridUnitType.Pixel)

            If _proyecto IsNot Nothing Then
                _proyecto.TreeWidth = requiredWidth
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds an open or close command for one line group through TryCreate, which checks the
    ''' geometry; on failure the reason is shown and no command is executed.
    ''' </summary>
    Private Sub ApplyLineClosedState(groupIndex As Integer, closed As Boolean)
        If _proyecto Is Nothing Then Return

        Dim closedCommand As MelviLor.LineClosedChangeCommand = Nothing
        Dim validationError As LineGeometryValidationError = LineGeometryValidationError.None
        Dim description As String = TranslateDrawView(If(closed, "Command.CloseLine", "Command.OpenLine"))
        If Not MelviLor.LineClosedChangeCommand.TryCreate(_proyecto, groupIndex, closed, description, closedCommand, validationError) Then
            ShowLineClosedValidationError(validationError)
            ' BeginInvoke queues RefreshProjectInterface to run after the current handler returns,
            ' so the interface is redrawn from the project this call left unchanged.
            Dispatcher.BeginInvoke(CType(AddressOf RefreshProjectInterface, Action))
            Return
        End If

        ' A successful TryCreate can still hand back Nothing, in which case no command runs.
        If closedCommand IsNot Nothing Then
            _proyecto.EjecutarComando(closedCommand)
        End If
    End Sub

    ''' <summary>
    ''' Maps each known validation error to its own translation key; None and any other value fall
    ''' through to the generic invalid-geometry message, shown as a modal warning with a single OK
    ''' button.
    ''' </summary>
    Private Sub ShowLineClosedValidationError(validationError As LineGeometryValidationError)
        Dim messageKey As String
        Select Case validationError
            Case LineGeometryValidationError.NoSegments
                messageKey = "Message.CloseLine.NoSegments"
            Case LineGeometryValidationError.ZeroLengthSegment
                messageKey = "Message.CloseLine.ZeroLengthSegment"
            Case LineGeometryValidationError.Discontinuous
                messageKey = "Message.CloseLine.Discontinuous"
            Case LineGeometryValidationError.NotEnoughVertices
                messageKey = "Message.CloseLine.NotEnoughVertices"
            Case Else
                messageKey = "Message.CloseLine.InvalidGeometry"
        End Select

        System.Windows.MessageBox.Show(TranslateDrawView(messageKey),
                        TranslateDrawView("Message.CloseLine.Title"),
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning)
    End Sub
    ''' <summary>
    ''' Applies a line-style change through the current project command service.
    ''' </summary>
    Private Sub ApplyLineType(groupIndex As Integer, lineType As Integer)
        ' Rejects a missing project and a group index outside Lineas.Groups before anything is
        ' read, so the indexer on the following lines cannot go out of range.
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Lineas.Groups.Count Then Return
        ' Line types are limited to 0 through 6; any other number is ignored without a message.
        If lineType < 0 OrElse lineType > 6 Then Return
        ' An unchanged value returns early so no command is created for a no-op.
        If _proyecto.Lineas.Groups(groupIndex).LineType = lineType Then Return

        ' ChangeProperty receives the group index as a one-element array together with a getter
        ' and a setter; the lambdas cast the group they receive to LineGroup to reach LineType.
        MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
            _proyecto,
            TipoEntidad.Linea,
            {groupIndex},
            Function(group) CType(group, LineGroup).LineType,
            Sub(group, value) CType(group, LineGroup).LineType = value,
            lineType,
            TranslateDrawView("Command.ChangeLineType"))
    End Sub

    ''' <summary>
    ''' Applies the fill color of a line group.
    ''' </summary>
    Private Sub ApplyLineFillColor(groupIndex As Integer, colorArgb As Integer)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Lineas.Groups.Count Then Return
        ' Any ARGB integer is accepted, alpha included; only the bounds check and the same-value
        ' check guard the call.
        If _proyecto.Lineas.Groups(groupIndex).FillColorArgb = colorArgb Then Return

        MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
            _proyecto,
            TipoEntidad.Linea,
            {groupIndex},
            Function(group) CType(group, LineGroup).FillColorArgb,
            Sub(group, value) CType(group, LineGroup).FillColorArgb = value,
            colorArgb,
            TranslateDrawView("Command.ChangeFillColor"))
    End Sub

    Private Sub ApplyLineFillMode(groupIndex As Integer, fillMode As Integer)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Lineas.Groups.Count Then Return
        ' Fill modes range from 0 through 7, one more than line types; values outside that range
        ' are dropped silently.
        If fillMode < 0 OrElse fillMode > 7 Then Return
        If _proyecto.Lineas.Groups(groupIndex).FillMode = fillMode Then Return

        MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
            _proyecto,
            TipoEntidad.Linea,
            {groupIndex},
            Function(group) CType(group, LineGroup).FillMode,
            Sub(group, value) CType(group, LineGroup).FillMode = value,
            fillMode,
            TranslateDrawView("Command.ChangeFill"))
    End Sub

    ''' <summary>
    ''' Color, active state and name work on any entity type, taking Tipo and GroupIndex from the
    ''' tree node. Unlike the line-only setters, they skip the bounds and same-value checks, so
    ''' picking the current color again still calls ChangeProperty.
    ''' </summary>
    Private Sub ApplyColorToModel(n As NodeVM, argb As Integer)
        If _proyecto Is Nothing OrElse n Is Nothing Then Return
        Dim t As TipoEntidad = n.Tipo
        Dim idx As Integer = n.GroupIndex

        MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
            _proyecto,
            t,
            {idx},
            Function(g) g.ColorArgb,
            Sub(g, v) g.ColorArgb = v,
            argb,
            "Cambiar color")
    End Sub
    ''' <summary>
    ''' Active state follows the same node-based pattern, writing the new Boolean through the
    ''' group's Active property.
    ''' </summary>
    Private Sub ApplyActiveToModel(n As NodeVM, active As Boolean)
        If _proyecto Is Nothing Then Return
        Dim t As TipoEntidad = n.Tipo
        Dim idx As Integer = n.GroupIndex

        MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
            _proyecto,
            t,
            {idx},
            Function(g) g.Active,
            Sub(g, v) g.Active = v,
            active,
            TranslateDrawView("Command.ChangeActiveState"))
    End Sub
    Private Sub ApplyLineFillOpacity(groupIndex As Integer, opacityPercent As Integer)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Lineas.Groups.Count Then Return
        ' Opacity must be a whole percent from 1 to 100, so 0, negatives and 101 are rejected.
        If opacityPercent < 1 OrElse opacityPercent > 100 Then Return
        If _proyecto.Lineas.Groups(groupIndex).FillOpacityPercent = opacityPercent Then Return

        MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
            _proyecto,
            TipoEntidad.Linea,
            {groupIndex},
            Function(group) CType(group, LineGroup).FillOpacityPercent,
            Sub(group, value) CType(group, LineGroup).FillOpacityPercent = value,
            opacityPercent,
            TranslateDrawView("Command.ChangeFillOpacity"))
    End Sub
    Private Sub ApplyLineWidth(groupIndex As Integer, lineWidth As Integer)
        If _proyecto Is Nothing OrElse groupIndex < 0 OrElse groupIndex >= _proyecto.Lineas.Groups.Count Then Return
        ' Width must be at least 1, with no upper limit; 0 and negatives return early.
        If lineWidth < 1 Then Return
        If _proyecto.Lineas.Groups(groupIndex).LineWidth = lineWidth Then Return

        MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
            _proyecto,
            TipoEntidad.Linea,
            {groupIndex},
            Function(group) CType(group, LineGroup).LineWidth,
            Sub(group, value) CType(group, LineGroup).LineWidth = value,
            lineWidth,
            TranslateDrawView("Command.ChangeLineWidth"))
    End Sub

    ''' <summary>
    ''' Names go through the same pattern; the string is passed as given, so empty or whitespace
    ''' names are not filtered here.
    ''' </summary>
    Private Sub ApplyNameToModel(n As NodeVM, newName As String)
        If _proyecto Is Nothing Then Return
        Dim t As TipoEntidad = n.Tipo
        Dim idx As Integer = n.GroupIndex

        MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(
            _proyecto,
            t,
            {idx},
            Function(g) g.Name,
            Sub(g, v) g.Name = v,
            newName,
            TranslateDrawView("Command.ChangeName"))
    End Sub
#End Region


    ''' <summary>
    ''' Fits all content in whichever view is showing: the 3D view when EstaEnVista3D is set, and
    ''' the main 2D form otherwise. A missing view makes the call a no-op.
    ''' </summary>
    Public Sub VerTodoGlobal()
        If EstaEnVista3D Then
            View3D?.VerTodo3D()
        Else
            _frm?.VerTodo()
        End If
    End Sub

    ''' <summary>
    ''' Repaints every 2D pane including its child controls, and rebuilds geometry only in 3D views
    ''' that are currently visible. The main 3D view is marked for a later refresh instead of being
    ''' rebuilt now.
    ''' </summary>
    Public Sub RefreshSondeoNameStyle()
        For Each pane In _viewPanes
            pane.Form.Invalidate(True)
            If pane.ThreeD.Visibility = Visibility.Visible Then pane.ThreeD.RefreshProjectGeometry()
        Next
        _frm?.Invalidate(True)
        MarkView3DForRefresh()
    End Sub

    ''' <summary>
    ''' Unlike RefreshSondeoNameStyle, every pane's 3D view refreshes its markers whether it is
    ''' visible or not, and the main 3D view is refreshed immediately.
    ''' </summary>
    Public Sub RefreshSnapVertexMarkers()
        For Each pane In _viewPanes
            pane.Form.Invalidate(True)
            pane.ThreeD.RefreshSnapVertexMarkers()
        Next
        _frm?.Invalidate(True)
        View3D?.RefreshSnapVertexMarkers()
    End Sub

    ''' <summary>
    ''' Applies the multicolor background colors (2D / 3D) coming from the
    ''' preferences -> multicolor tab to every project window and remembers them
    ''' so the projects created later are drawn with the same colors.
    ''' </summary>
    Public Sub SetViewBackgroundColors(view2DBackgroundArgb As Integer, view3DBackgroundArgb As Integer)
        _multiBackground2D = view2DBackgroundArgb
        _multiBackground3D = view3DBackgroundArgb

        For Each pane In _viewPanes
            pane.Form.SetViewBackgroundColor(view2DBackgroundArgb)
            pane.ThreeD.SetBackgroundColor(view3DBackgroundArgb)
        Next

        _frm?.SetViewBackgroundColor(view2DBackgroundArgb)
        View3D?.SetBackgroundColor(view3DBackgroundArgb)
    End Sub

    ''' <summary>
    ''' Opens the color dialog from a color swatch click and applies the
    ''' chosen color to the node/prop represented by that swatch.
    ''' </summary>
    Private Sub ColorSwatch_MouseLeftButtonDown(sender As Object,
                                                e As System.Windows.Input.MouseButtonEventArgs)
        ' The swatch's Tag decides the target, which is either a NodeVM or a PropVM. A node that
        ' IsNodeEditable rejects, or a disabled prop, swallows the click without opening the
        ' dialog.
        Dim border = TryCast(sender, Border)
        If border Is Nothing Then Return

        Dim targetNode = TryCast(border.Tag, NodeVM)
        Dim targetProp = TryCast(border.Tag, PropVM)

        If targetNode IsNot Nothing AndAlso IsNodeEditable(targetNode) = False Then
            e.Handled = True
            Return
        End If

        If targetProp IsNot Nothing AndAlso Not targetProp.IsEnabled Then
            e.Handled = True
            Return
        End If

        ' When the Tag is neither type, the method returns without marking the event handled, so
        ' the click keeps routing.
        Dim currentArgb As Integer
        If targetNode IsNot Nothing Then
            currentArgb = targetNode.ColorArgb
        ElseIf targetProp IsNot Nothing Then
            currentArgb = targetProp.ColorArgb
        Else
            Return
        End If

        ' The dialog is themed dark or light from this control, seeded with the current ARGB
        ' including alpha, and disposed by the Using block; cancelling leaves the color unchanged.
        Using dialog As New RMFreeForms.GeometryColorDialog(GeometryColorPicker.IsDark(Me))
            dialog.Color = System.Drawing.Color.FromArgb(currentArgb)
            If GeometryColorPicker.Show(dialog, Me) <> System.Windows.Forms.DialogResult.OK Then
                e.Handled = True
                Return
            End If

            ' Only the target view model's ColorArgb is set here; nothing in this method calls
            ' ApplyColorToModel.
            If targetNode IsNot Nothing Then
                targetNode.ColorArgb = dialog.Color.ToArgb()
            Else
                targetProp.ColorArgb = dialog.Color.ToArgb()
            End If
        End Using

        e.Handled = True
    End Sub

    ''' <summary>
    ''' Searches the whole tree from RootNodes and returns the first node flagged IsEditing, or
    ''' Nothing when none is.
    ''' </summary>
    Private Function GetEditingNode() As NodeVM
        Return GetAllNodes(RootNodes).FirstOrDefault(Function(n As NodeVM) n.IsEditing)
    End Function
    ''' <summary>
    ''' Moves the first selected node one step earlier in draw order; it does nothing while no
    ''' project is open or any edit is in progress.
    ''' </summary>
    Private Sub BtnMoveUp_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If _proyecto Is Nothing OrElse IsAnyEditing() Then Return

        Dim selectedNode = SelectedNodes.FirstOrDefault()
        If selectedNode Is Nothing Then Return

        Dim items As List(Of MelviLor.DrawItem) = _proyecto.GetDrawItemsOrdered()
        ' The node is matched to its draw item on both Tipo and GroupIndex; FindIndex gives -1
        ' when no item matches.
        Dim selectedIndex As Integer = items.FindIndex(Function(i) i.Key.Tipo = selectedNode.Tipo AndAlso i.Key.GroupIndex = selectedNode.GroupIndex)

        ' This test covers both "not found" (-1) and "already first" (0). For example, with items
        ' A, B, C and B selected, the index is 1, so B is moved before A.
        If selectedIndex <= 0 Then Return

        Dim itemBefore As MelviLor.DrawItem = items(selectedIndex - 1)

        Dim keySelected As New MelviLor.EntityKey(selectedNode.Tipo, selectedNode.GroupIndex, "")
        Dim keyOther As MelviLor.EntityKey = itemBefore.Key

        ' Snapshots are taken on both sides of the move so the command holds both orders. The move
        ' has already been applied, so the command is registered as executed rather than run, and
        ' listeners are notified only when the order actually changed.
        Dim beforeOrder As List(Of MelviLor.EntityKey) = _proyecto.GetDrawOrderSnapshot()

        _proyecto.MoveDrawItemBefore(keySelected, keyOther)

        Dim afterOrder As List(Of MelviLor.EntityKey) = _proyecto.GetDrawOrderSnapshot()

        If Not MelviLor.ProyectoGeom.DrawOrdersEqual(beforeOrder, afterOrder) Then
            Dim cmd As New MelviLor.DrawOrderChangeCommand(_proyecto, beforeOrder, afterOrder, TranslateDrawView("Command.MoveEntityUp"))
            _proyecto.RegistrarComandoEjecutado(cmd)
            _proyecto.NotificarCambioOrdenDibujo()
        End If
    End Sub
    ''' <summary>
    ''' Moving down is done by moving the following item before the selected one. For example, with
    ''' items A, B, C and B selected, C is moved before B, giving A, C, B.
    ''' </summary>
    Private Sub BtnMoveDown_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If _proyecto Is Nothing OrElse IsAnyEditing() Then Return

        Dim selectedNode = SelectedNodes.FirstOrDefault()
        If selectedNode Is Nothing Then Return

        Dim items As List(Of MelviLor.DrawItem) = _proyecto.GetDrawItemsOrdered()
        Dim selectedIndex As Integer = items.FindIndex(Function(i) i.Key.Tipo = selectedNode.Tipo AndAlso i.Key.GroupIndex = selectedNode.GroupIndex)

        ' Stops when the node is not found or is already last, so index + 1 always stays in range.
        If selectedIndex < 0 OrElse selectedIndex >= items.Count - 1 Then Return

        Dim itemAfter As MelviLor.DrawItem = items(selectedIndex + 1)

        Dim keySelected As New MelviLor.EntityKey(selectedNode.Tipo, selectedNode.GroupIndex, "")
        Dim keyOther As MelviLor.EntityKey = itemAfter.Key

        Dim beforeOrder As List(Of MelviLor.EntityKey) = _proyecto.GetDrawOrderSnapshot()

        _proyecto.MoveDrawItemBefore(keyOther, keySelected)

        Dim afterOrder As List(Of MelviLor.EntityKey) = _proyecto.GetDrawOrderSnapshot()

        If Not MelviLor.ProyectoGeom.DrawOrdersEqual(beforeOrder, afterOrder) Then
            Dim cmd As New MelviLor.DrawOrderChangeCommand(_proyecto, beforeOrder, afterOrder, TranslateDrawView("Command.MoveEntityDown"))
            _proyecto.RegistrarComandoEjecutado(cmd)
            _proyecto.NotificarCambioOrdenDibujo()
        End If
    End Sub

    ''' <summary>
    ''' Returns False when there is no field name or no values, and True once Min, Max and, on first
    ''' use, the baseline values have been set.
    ''' </summary>
    Private Function UpdateSondeoAssayStatistics(groupIndex As Integer,
                                                 settings As GarmeRen.SondeoAssayDisplaySettings) As Boolean
        ' Recomputes the Min/Max limits and the scaling reference (90th-percentile
        ' value) for a single drillhole sample assay field. Min/Max are kept in
        ' sync with the actual data so the Property editor always shows the real
        ' data bounds. On the first initialization the subtract value and the
        ' data extremes are captured as the baseline range, the 90th percentile
        ' is used as the scaling reference, and the scale value for 10 m starts
        ' equal to that reference.
        If settings Is Nothing OrElse String.IsNullOrWhiteSpace(settings.FieldName) Then Return False

        Dim values As List(Of Double) = GetSondeoAssayValues(groupIndex, settings.FieldName)

        ' Values are sorted ascending so the minimum, maximum and percentile become simple index
        ' lookups.
        Dim sorted = values.OrderBy(Function(v) v).ToList()
        ' With no values, Min and Max drop to 0. Baseline fields are zeroed only while
        ' uninitialized, and IsInitialized stays False, so the first call that finds data still
        ' captures a baseline.
        If sorted.Count = 0 Then
            settings.MinimumValue = 0.0
            settings.MaximumValue = 0.0
            If Not settings.IsInitialized Then
                settings.SubtractValue = 0.0
                settings.UpperCutoff = 0.0
                settings.ScaleValueForTenMetres = 0.0
            End If
            Return False
        End If

        Dim minValue As Double = sorted.First()
        Dim maxValue As Double = sorted.Last()

        ' Min/Max track the real data range.
        settings.MinimumValue = minValue
        settings.MaximumValue = maxValue

        ' 90th percentile used as the scaling reference value.
        Dim idx As Integer = CInt(Math.Ceiling(sorted.Count * 0.9)) - 1
        ' The clamp keeps idx inside the list for any count.
        idx = Math.Max(0, Math.Min(sorted.Count - 1, idx))
        Dim percentileValue As Double = sorted(idx)

        If Not settings.IsInitialized Then
            ' First access: capture the original min as the subtract baseline and
            ' the data extremes, scale to the 90th percentile and start the scale
            ' value for 10 m at that same reference value.
            If minValue > 0.0R AndAlso maxValue > minValue Then
                settings.SubtractValue = minValue
            Else
                settings.SubtractValue = 0.0R
            End If
            settings.UpperCutoff = maxValue
            settings.ScaleValueForTenMetres = percentileValue

            ' The scale must sit above the baseline. If the percentile does not, the maximum is
            ' used; failing that, the baseline plus a tenth of |max|, with a floor of 0.000001.
            ' For example, ten 1s and one 5 give a percentile of 1, equal to the baseline, so the
            ' scale becomes 5. Every value being −3 gives baseline 0 and scale 0.3, and all zeros
            ' give 0.000001.
            If settings.ScaleValueForTenMetres <= settings.SubtractValue Then
                If maxValue > settings.SubtractValue Then
                    settings.ScaleValueForTenMetres = maxValue
                Else
                    Dim span As Double = Math.Max(0.000001R, Math.Abs(maxValue) * 0.1R)
                    settings.ScaleValueForTenMetres = settings.SubtractValue + span
                End If
            End If

            ' Later calls only refresh Min and Max, leaving SubtractValue, UpperCutoff and
            ' ScaleValueForTenMetres as they are.
            settings.IsInitialized = True
        End If
        Return True
    End Function

#Region "TREE"
    Private Sub tvEntidades_SelectedItemChanged(sender As Object,
                                                e As RoutedPropertyChangedEventArgs(Of Object))
        ClearEditing(Nothing)

    End Sub


#End Region
    ''' <summary>
    ''' Maps each entity type to an image resource in the WpfRecMin assembly through a pack URI. A
    ''' type without an icon returns Nothing, and each call builds a new BitmapImage.
    ''' </summary>
    Private Function LoadIconForTipo(t As TipoEntidad) As System.Windows.Media.Imaging.BitmapImage
        Dim uri As Uri = Nothing

        Select Case t
            Case TipoEntidad.Linea
                uri = New Uri("pack://application:,,,/WpfRecMin;component/Images/lin_16.png")
            Case TipoEntidad.Superficie
                uri = New Uri("pack://application:,,,/WpfRecMin;component/Images/sup_16.png")
            Case TipoEntidad.Nota
                uri = New Uri("pack://application:,,,/WpfRecMin;component/Images/notaopen_16.png")
            Case TipoEntidad.Punto
                uri = New Uri("pack://application:,,,/WpfRecMin;component/Images/pts_16.png")
            Case TipoEntidad.Triangulo
                uri = New Uri("pack://application:,,,/WpfRecMin;component/Images/t3_16.png")
            Case TipoEntidad.Bloque
                uri = New Uri("pack://application:,,,/WpfRecMin;component/Images/blk_16.png")
            Case TipoEntidad.Capa
                uri = New Uri("pack://application:,,,/WpfRecMin;component/Images/capa_16.png")
            Case TipoEntidad.Sondeo
                uri = New Uri("pack://application:,,,/WpfRecMin;component/Images/son_16.png")
            Case TipoEntidad.Imagen
                uri = New Uri("pack://application:,,,/WpfRecMin;component/Images/ima_16.png")
            Case Else
                Return Nothing
        End Select

        Return New System.Windows.Media.Imaging.BitmapImage(uri)
    End Function


#Region "SLIDER EDICION LOAD VALUE"


    ''' <summary>
    ''' A slider edit opens on mouse press only for an enabled property, so a disabled slider never
    ''' starts one.
    ''' </summary>
    Private Sub NumericSlider_PreviewMouseLeftButtonDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim sl = TryCast(sender, Slider)
        Dim prop = TryCast(sl?.DataContext, PropVM)
        If prop IsNot Nothing AndAlso prop.IsEnabled Then
            prop.BeginSliderEdit()
        End If
    End Sub

    ''' <summary>
    ''' Commit runs on mouse release and also on lost capture, so CommitSliderEdit can run more than
    ''' once for one drag, and without any edit having begun.
    ''' </summary>
    Private Sub NumericSlider_PreviewMouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim sl = TryCast(sender, Slider)
        Dim prop = TryCast(sl?.DataContext, PropVM)
        prop?.CommitSliderEdit()
    End Sub

    ''' <summary>
    ''' Covers drags that end without a mouse-up reaching this slider, such as when capture is taken
    ''' by another element or window.
    ''' </summary>
    Private Sub NumericSlider_LostMouseCapture(sender As Object, e As System.Windows.Input.MouseEventArgs)
        Dim sl = TryCast(sender, Slider)
        Dim prop = TryCast(sl?.DataContext, PropVM)
        prop?.CommitSliderEdit()
    End Sub
#End Region


End Class
