' Connects a ProyectoGeom project to this drawing control and keeps the embedded WinForms drawing
' form, the 3D view and the entity tree in step with it. SetProyecto detaches the previous
' project's events, attaches the new one's, creates the hosted FrmDraw on first use, and pushes
' the project into both views before rebuilding the tree. The project event handlers may be raised
' off the UI thread, so each one re-posts itself to the WPF Dispatcher before refreshing the tree,
' view panes or drawing. Selection flows from the project to the tree: clearing starts in the tree
' and ends with the project's ClearSelection, which raises SelectionChanged back here. The
' drillhole assay section keeps the legacy color field and legend names aligned with the left and
' right assay display settings, and builds numeric editors whose callbacks validate input and
' commit it through GroupEditService.ChangeProperty.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports QuavaRex.Labels.Textures
Imports MelviLor
Imports MelviLor.CurveGeneration
Imports GalvaRo
Imports RMFreeCore
Imports RMFreeCore.Common
Imports RMFreeCore.Common.RecMinPaths
Imports RMFreeCore.Documents
Imports RMFreeCore.IO
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Localization
Imports RMFreeCore.Models
Imports RMFreeForms
Imports GarmeRen

Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Builds the short count text shown for a tree node, using a localized label and the group's
    ''' item count formatted with N0. For example, a Punto group holding 12500 points gives the
    ''' Points label followed by 12,500 under an en-US culture. Capa and Nota index Groups directly
    ''' without a range check, so callers must pass a valid index for those types.
    ''' </summary>
    Private Function GetNodeInfoText(tipo As TipoEntidad, groupIndex As Integer) As String
        ' With no project loaded, every node gets an empty text.
        If _proyecto Is Nothing Then Return ""

        Select Case tipo
            Case TipoEntidad.Capa
                Return CapaDialog.T("Count", _proyecto.Capas.Groups(groupIndex).Units.Count)
            Case TipoEntidad.Nota
                Return NoteDialog.T("Count", _proyecto.Notas.Groups(groupIndex).Count)
            Case TipoEntidad.Linea
                ' An index outside the group list skips the Return and falls through to the empty
                ' string at the end.
                If groupIndex >= 0 AndAlso groupIndex < _proyecto.Lineas.Groups.Count Then
                    Return $"{LocalizationService.T("General", "Segments")}: {_proyecto.Lineas.Groups(groupIndex).Count:N0}"
                End If
            Case TipoEntidad.Superficie
                If groupIndex >= 0 AndAlso groupIndex < _proyecto.Superficies.Groups.Count Then
                    Return $"{LocalizationService.T("General", "Segments")}: {_proyecto.Superficies.Groups(groupIndex).Count:N0}"
                End If
            Case TipoEntidad.Punto
                If groupIndex >= 0 AndAlso groupIndex < _proyecto.Puntos.Groups.Count Then
                    Return $"{LocalizationService.T("General", "Points")}: {_proyecto.Puntos.Groups(groupIndex).Count:N0}"
                End If
            Case TipoEntidad.Triangulo
                If groupIndex >= 0 AndAlso groupIndex < _proyecto.Triangulos.Groups.Count Then
                    Dim grp = _proyecto.Triangulos.Groups(groupIndex)
                    Return $"{LocalizationService.T("General", "Triangles")}: {grp.Count:N0}"
                End If
            Case TipoEntidad.Bloque
                If groupIndex >= 0 AndAlso groupIndex < _proyecto.Bloques.Groups.Count Then
                    Return $"{LocalizationService.T("General", "Blocks")}: {_proyecto.Bloques.Groups(groupIndex).Count:N0}"
                End If
            Case TipoEntidad.Sondeo
                If groupIndex >= 0 AndAlso groupIndex < _proyecto.Sondeos.Groups.Count Then
                    Return $"{LocalizationService.T("General", "Drillholes")}: {_proyecto.Sondeos.Groups(groupIndex).Count:N0}"
                End If
            Case TipoEntidad.Imagen
                If groupIndex >= 0 AndAlso groupIndex < _proyecto.Rasters.Groups.Count Then
                    Return $"{LocalizationService.T("General", "Images")}: {_proyecto.Rasters.Groups(groupIndex).Count:N0}"
                End If
        End Select

        ' Reached for out-of-range indexes and for any TipoEntidad value not listed above.
        Return ""
    End Function
    ''' <summary>
    ''' Handlers must be removed from the old project before _proyecto is overwritten. Otherwise the
    ''' old project would keep calling into this control. Passing the same project again keeps the
    ''' rosette guide and panes, re-adds the handlers without duplicating them, and still resets the
    ''' view to plan, north and orthogonal. Passing Nothing only detaches the handlers; the form, 3D
    ''' view and tree are not given a new project.
    ''' </summary>
    Public Sub SetProyecto(p As ProyectoGeom)
        ' Si cambiamos de proyecto, destruimos vistaRosetaGuia
        If Not ReferenceEquals(p, _proyecto) Then
            SetRosetteGuide(Nothing)

            ' Si cambiamos de proyecto, las ventanas Directriz/Cortes pertenecen
            ' al proyecto anterior y deben destruirse.
            ResetViewPanes()
        End If

        ' Desuscribirse del proyecto anterior
        If _proyecto IsNot Nothing Then
            ' Each RemoveHandler has to name the same method as the matching AddHandler below, or
            ' the subscription stays attached. SondeoSurveyChanged shares OnSondeoZonesChanged
            ' with the zones event.
            RemoveHandler _proyecto.ProyectoModificado, AddressOf OnProyectoModificado
            RemoveHandler _proyecto.SondeoZonesChanged, AddressOf OnSondeoZonesChanged
            RemoveHandler _proyecto.SondeoSurveyChanged, AddressOf OnSondeoZonesChanged
            RemoveHandler _proyecto.OrdenDibujoModificado, AddressOf OnOrdenDibujoModificado
            RemoveHandler _proyecto.SelectionChanged, AddressOf OnSelectionChanged
        End If

        ' From here on, every handler in this file reads the new project through _proyecto.
        _proyecto = p

        If _proyecto IsNot Nothing Then
            ' Si el proyecto aún no tiene estado de cámara, crear uno por defecto.
            If _proyecto.Vista Is Nothing Then
                _proyecto.Vista = New ViewState()
            End If

            ' La vista activa siempre debe arrancar en Plano + Norte.
            _proyecto.Vista.TipoVista = TipoVista.XY
            _proyecto.Vista.Lado = LadoVista.Norte
            ' The 3D projection is also forced to orthogonal, so any projection stored in the
            ' project's ViewState is replaced on every call.
            _proyecto.Vista.Proyeccion3D = TipoProyeccion3D.Ortogonal

            ' This runs before the handlers below are attached, so any project events raised
            ' during synchronization do not reach this control.
            ProjectLegendUsageService.SynchronizeOverlayStates(_proyecto)

            ' Suscribirse al nuevo proyecto y refrescar su contenido.
            AddHandler _proyecto.ProyectoModificado, AddressOf OnProyectoModificado
            AddHandler _proyecto.SondeoZonesChanged, AddressOf OnSondeoZonesChanged
            AddHandler _proyecto.SondeoSurveyChanged, AddressOf OnSondeoZonesChanged
            AddHandler _proyecto.OrdenDibujoModificado, AddressOf OnOrdenDibujoModificado
            AddHandler _proyecto.SelectionChanged, AddressOf OnSelectionChanged

            'Si no existe aún, lo creamos
            If _frm Is Nothing Then
                ' The form is created only once, on the first non-null project, and reused
                ' afterwards. TopLevel must be False for a WinForms Form to be added to another
                ' control's Controls collection.
                _frm = New FrmDraw With {
                    .TopLevel = False,
                    .FormBorderStyle = System.Windows.Forms.FormBorderStyle.None,
                    .Dock = System.Windows.Forms.DockStyle.Fill
                }
                AddHandler _frm.NoteRequested, AddressOf AddNoteAt
                ' View3D is subscribed inside this block, so its handlers are attached once,
                ' together with the form's.
                AddHandler View3D.NoteRequested, AddressOf AddNoteAt

                AddHandler _frm.RequestClearSelection,
                    AddressOf OnRequestClearSelection

                ' Coordinates from both the 2D form and the 3D view are forwarded to the same
                ' UpdateCoords delegate. The ?. operator skips the call while nothing is assigned
                ' to it.
                AddHandler _frm.MouseWorldChanged,
                    Sub(x, y, z, tv, snapped)
                        UpdateCoords?.Invoke(x, y, z, tv, snapped)
                    End Sub

                AddHandler View3D.MouseWorldChanged,
                    Sub(x, y, z, tv, snapped)
                        UpdateCoords?.Invoke(x, y, z, tv, snapped)
                    End Sub


                ' A non-top-level form hosted in a panel is only visible after Show is called.
                _panel.Controls.Add(_frm)
                _frm.Show()
            End If


            ' Both views receive the project before the tree is rebuilt, on every call with a
            ' non-null project.
            _frm.SetProyecto(_proyecto)
            View3D.SetProyecto(_proyecto)
            RebuildTreeFromProyecto(Nothing, -1)
        End If
    End Sub

    Private Sub OnRequestClearSelection()
        LimpiarSeleccionActual()
    End Sub

    ''' <summary>
    ''' Project selection may be raised on another thread, so the handler re-posts itself with the
    ''' same arguments to the Dispatcher and returns. Each tree node's IsSelected is recomputed from
    ''' the project rather than from the tree. Nodes with a negative GroupIndex are never selected,
    ''' and AndAlso keeps IsSelected from being called with such an index.
    ''' </summary>
    Private Sub OnSelectionChanged(sender As Object, e As ProyectoGeom.SelectionChangedEventArgs)
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(Sub() OnSelectionChanged(sender, e)))
            Return
        End If

        For Each nodo In GetAllNodes(RootNodes)
            nodo.IsSelected =
            nodo.GroupIndex >= 0 AndAlso
            _proyecto.IsSelected(nodo.Tipo, nodo.GroupIndex)
        Next

        ' This is read after the loop above, so it reflects the selection just copied from the
        ' project.
        _lastSelectedNode =
        SelectedNodes.FirstOrDefault()

        For Each root In RootNodes
            ExpandSelectedEntityBranches(root)
        Next

        ' Open auxiliary panes are redrawn first, then the main form, so every view shows the new
        ' selection.
        For Each vp In _viewPanes
            vp.Form.RefrescarDibujo()
        Next

        If Dispatcher.CheckAccess() Then
            If _frm IsNot Nothing Then
                _frm.RefrescarDibujo()
            End If
        Else
            Dispatcher.BeginInvoke(
                Sub()
                    If _frm IsNot Nothing Then
                        _frm.RefrescarDibujo()
                    End If
                End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Clears the control's own selection, then visible tree items, then the stored node
    ''' references, and the project last. The project's ClearSelection raises SelectionChanged,
    ''' which recomputes the nodes through OnSelectionChanged.
    ''' </summary>
    Private Sub LimpiarSeleccionActual()
        ClearSelection()

        ' refleja el cambio en el árbol (visibleTreeItem.IsSelected=False)
        For Each item In EnumerarTreeItems(tvEntidades)
            If item.IsSelected Then
                item.IsSelected = False
            End If
        Next

        ' Resetting the last-selected, dragged and pending nodes keeps later clicks or drags from
        ' starting with nodes from the cleared selection.
        _lastSelectedNode = Nothing
        _draggedNode = Nothing
        _pendingSingleSelection = Nothing

        ' _proyecto.ClearSelection() dispara OnSelectionChanged al árbol y al
        ' documento
        If _proyecto IsNot Nothing Then
            _proyecto.ClearSelection()
        End If
    End Sub



    ''' <summary>
    ''' Zone and survey changes only mark the 3D view for refresh; the tree and 2D form are left
    ''' untouched. Off the UI thread the mark is posted asynchronously, so it runs after the raising
    ''' code continues.
    ''' </summary>
    Private Sub OnSondeoZonesChanged()
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(New Action(AddressOf MarkView3DForRefresh))
            Return
        End If

        MarkView3DForRefresh()
    End Sub

    ''' <summary>
    ''' Refreshing the interface and redrawing the form are posted together as one delegate, so they
    ''' run in the same order as on the UI thread. BeginInvoke returns at once, so the caller does
    ''' not wait for the refresh.
    ''' </summary>
    Private Sub OnProyectoModificado()

        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(
            Sub()
                RefreshProjectInterface()
                If _frm IsNot Nothing Then
                    _frm.RefrescarDibujo()
                End If
            End Sub
        )
            Return
        End If

        RefreshProjectInterface()
        If _frm IsNot Nothing Then
            _frm.RefrescarDibujo()
        End If

    End Sub
    ''' <summary>
    ''' Refreshes the interface only, without redrawing the form.
    ''' </summary>
    Private Sub OnProyectoModificado_amtes()
        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(
                Sub() RefreshProjectInterface())
            Return
        End If

        RefreshProjectInterface()
    End Sub

    ''' <summary>
    ''' Draw-order changes refresh the interface, marshalled to the UI thread in the same way as
    ''' OnProyectoModificado, but the form is not redrawn here.
    ''' </summary>
    Private Sub OnOrdenDibujoModificado()

        If Not Dispatcher.CheckAccess() Then
            Dispatcher.BeginInvoke(
        Sub()
            RefreshProjectInterface()
        End Sub)
            Return
        End If

        ' NO recomputar selección a partir de TreeView
        RefreshProjectInterface()

    End Sub

#Region "Legacy Sondeo assay compatibility"
    ''' <summary>
    ''' Aligns each of the four legacy names with its new display setting: ColorFieldName1 and
    ''' ColorLegendName1 pair with RightAssayDisplay, and the 2 names pair with LeftAssayDisplay. A
    ''' non-blank new value always overwrites the legacy one. A blank new value takes a non-blank
    ''' legacy one instead. When both are blank, nothing changes. EnsureAssayDisplaySettings runs
    ''' before either display setting is read.
    ''' </summary>
    Private Sub EnsureSondeoAssayFieldCompatibility(group As SondeoGroup)
        If group Is Nothing Then
            Return
        End If

        group.EnsureAssayDisplaySettings()

        If String.IsNullOrWhiteSpace(group.RightAssayDisplay.FieldName) AndAlso
           Not String.IsNullOrWhiteSpace(group.ColorFieldName1) Then
            ' A field recovered from the legacy name turns the display on and clears
            ' IsInitialized. For example, a blank right field with ColorFieldName1 set to Cu
            ' becomes an enabled right display on Cu. Legend names below are copied without
            ' touching these flags.
            group.RightAssayDisplay.FieldName = group.ColorFieldName1
            group.RightAssayDisplay.Enabled = True
            group.RightAssayDisplay.IsInitialized = False
        ElseIf Not String.IsNullOrWhiteSpace(group.RightAssayDisplay.FieldName) Then
            group.ColorFieldName1 = group.RightAssayDisplay.FieldName
        End If

        If String.IsNullOrWhiteSpace(group.RightAssayDisplay.LegendName) AndAlso
           Not String.IsNullOrWhiteSpace(group.ColorLegendName1) Then
            group.RightAssayDisplay.LegendName = group.ColorLegendName1
        ElseIf Not String.IsNullOrWhiteSpace(group.RightAssayDisplay.LegendName) Then
            group.ColorLegendName1 = group.RightAssayDisplay.LegendName
        End If

        If String.IsNullOrWhiteSpace(group.LeftAssayDisplay.FieldName) AndAlso
           Not String.IsNullOrWhiteSpace(group.ColorFieldName2) Then
            group.LeftAssayDisplay.FieldName = group.ColorFieldName2
            group.LeftAssayDisplay.Enabled = True
            group.LeftAssayDisplay.IsInitialized = False
        ElseIf Not String.IsNullOrWhiteSpace(group.LeftAssayDisplay.FieldName) Then
            group.ColorFieldName2 = group.LeftAssayDisplay.FieldName
        End If

        If String.IsNullOrWhiteSpace(group.LeftAssayDisplay.LegendName) AndAlso
           Not String.IsNullOrWhiteSpace(group.ColorLegendName2) Then
            group.LeftAssayDisplay.LegendName = group.ColorLegendName2
        ElseIf Not String.IsNullOrWhiteSpace(group.LeftAssayDisplay.LegendName) Then
            group.ColorLegendName2 = group.LeftAssayDisplay.LegendName
        End If
    End Sub

    ''' <summary>
    ''' Loads every legend preview under the application draw path and keeps only numeric ones with
    ''' a non-blank name. Names equal after trimming and ignoring case collapse to the first one
    ''' read, so "Cu " and "cu" leave a single entry. Results are sorted by name in the current
    ''' culture. Any exception during loading or filtering yields an empty list instead of
    ''' propagating.
    ''' </summary>
    Private Function GetNumericLegendPreviews() As List(Of LegendPreviewData)
        Try
            Dim previews = LegendsXmlReader.LoadLegendPreviews(RecMinPaths.AppDrawPath)

            Dim numericPreviews = previews.
                Where(Function(preview) preview IsNot Nothing AndAlso
                                      preview.IsNumeric AndAlso
                                      Not String.IsNullOrWhiteSpace(preview.Name)).
                GroupBy(Function(preview) preview.Name.Trim(), StringComparer.OrdinalIgnoreCase).
                Select(Function(group) group.First()).
                OrderBy(Function(preview) preview.Name, StringComparer.CurrentCultureIgnoreCase)

            Return numericPreviews.ToList()
        Catch
            Return New List(Of LegendPreviewData)()
        End Try
    End Function

    ''' <summary>
    ''' Collects every convertible value of one assay field across all drillholes of a group. The
    ''' field is located by case-insensitive name among visible field definitions only, so a hidden
    ''' or unknown field gives an empty list. The position found in AssayFields is what each value's
    ''' FieldIndex is compared against. For example, with fields Au then Cu, asking for "cu" gives
    ''' index 1, and from each interval the first value with FieldIndex 1 is read.
    ''' </summary>
    Private Function GetSondeoAssayValues(groupIndex As Integer, fieldName As String) As List(Of Double)
        Dim values As New List(Of Double)()

        If _proyecto Is Nothing OrElse
           _proyecto.Sondeos Is Nothing OrElse
           String.IsNullOrWhiteSpace(fieldName) Then
            Return values
        End If

        If groupIndex < 0 OrElse
           groupIndex >= _proyecto.Sondeos.Groups.Count Then
            Return values
        End If

        Dim holeGroup = _proyecto.Sondeos.Groups(groupIndex)
        Dim assayFieldIndex = holeGroup.AssayFields.FindIndex(Function(fieldDef) _
            fieldDef IsNot Nothing AndAlso
            fieldDef.IsVisible AndAlso
            String.Equals(fieldDef.Name, fieldName, StringComparison.OrdinalIgnoreCase))

        If assayFieldIndex < 0 Then
            Return values
        End If

        For Each drillhole As Sondeo In _proyecto.Sondeos.GetSondeosOfGroup(groupIndex)
            If drillhole Is Nothing OrElse drillhole.Assays Is Nothing Then
                Continue For
            End If

            For Each intervalAssay As SondeoIntervaloMulti In drillhole.Assays
                If intervalAssay Is Nothing OrElse intervalAssay.Valores Is Nothing Then
                    Continue For
                End If

                ' Only the first matching value per interval is used; any later duplicates with
                ' the same FieldIndex are ignored.
                Dim assayValue = intervalAssay.Valores.FirstOrDefault(Function(valueItem) _
                    valueItem IsNot Nothing AndAlso
                    valueItem.FieldIndex = assayFieldIndex)

                If assayValue Is Nothing Then
                    Continue For
                End If

                Dim numericValue As Double
                ' Values that TryConvertAssayValue rejects are skipped silently, so the list can
                ' be shorter than the number of intervals.
                If TryConvertAssayValue(assayValue.Value, numericValue) Then
                    values.Add(numericValue)
                End If
            Next
        Next

        Return values
    End Function

    ''' <summary>
    ''' Adds three numeric editors for one side's assay display: subtract value, upper cutoff and a
    ''' scale slider. All three share the decimals of the displayed field. Their starting values and
    ''' the slider range are read from settings now, so the range stays fixed until the properties
    ''' are built again. Each editor's callback routes through ApplySondeoAssayNumericValue, which
    ''' rejects out-of-order values.
    ''' </summary>
    Private Sub AddSondeoAssayScaleProperties(properties As List(Of PropVM),
                                              groupIndex As Integer,
                                              group As SondeoGroup,
                                              settings As SondeoAssayDisplaySettings,
                                              useRightDisplay As Boolean)
        If properties Is Nothing OrElse
           group Is Nothing OrElse
           settings Is Nothing Then
            Return
        End If

        Dim decimals = GetSondeoAssayDecimals(group, settings.FieldName)
        Dim subtractName = If(useRightDisplay, "Property.RightAssaySubtract", "Property.LeftAssaySubtract")
        Dim upperCutoffName = If(useRightDisplay, "Property.RightAssayUpperCutoff", "Property.LeftAssayUpperCutoff")
        Dim scaleName = If(useRightDisplay, "Property.RightAssayScale", "Property.LeftAssayScale")

        Dim subtractProperty As New PropVM() With {
            .Name = TranslateDrawView(subtractName),
            .IsNumericEditor = True,
            .NumericDecimals = decimals,
            .NumericValue = settings.SubtractValue
        }

        subtractProperty.ApplyNumericToModel = Sub(value)
                                                   ApplySondeoAssayNumericValue(
                                                       groupIndex,
                                                       useRightDisplay,
                                                       SondeoAssayNumericProperty.SubtractValue,
                                                       value)
                                               End Sub

        properties.Add(subtractProperty)

        Dim upperCutoffProperty As New PropVM() With {
            .Name = TranslateDrawView(upperCutoffName),
            .IsNumericEditor = True,
            .NumericDecimals = decimals,
            .NumericValue = settings.UpperCutoff
        }

        upperCutoffProperty.ApplyNumericToModel = Sub(value)
                                                      ApplySondeoAssayNumericValue(
                                                          groupIndex,
                                                          useRightDisplay,
                                                          SondeoAssayNumericProperty.UpperCutoff,
                                                          value)
                                                  End Sub

        properties.Add(upperCutoffProperty)

        ' The slider limits and step sizes are derived from the current settings and copied into
        ' both the numeric and slider bounds, so typed and dragged values share one range.
        Dim sliderParameters = CalculateAssayScaleSliderParameters(settings)

        Dim scaleProperty As New PropVM() With {
            .Name = TranslateDrawView(scaleName),
            .IsNumericEditor = True,
            .IsSliderEditor = True,
            .NumericDecimals = decimals,
            .NumericMinimum = sliderParameters.Minimum,
            .NumericMaximum = sliderParameters.Maximum,
            .SliderMinimum = sliderParameters.Minimum,
            .SliderMaximum = sliderParameters.Maximum,
            .SliderSmallChange = sliderParameters.SliderStep,
            .SliderLargeChange = sliderParameters.LargeStep,
            .SliderWheelChange = sliderParameters.WheelStep,
            .NumericValue = settings.ScaleValueForTenMetres
        }

        ' The scale callbacks use these copies; they hold the same group index and side that the
        ' earlier callbacks capture from the parameters.
        Dim capturedGroupIndex = groupIndex
        Dim capturedUseRightDisplay = useRightDisplay

        ' The preview callback and the final commit both call the same apply path. Each value
        ' applied while the slider moves therefore goes through the full validation and
        ' ChangeProperty call.
        scaleProperty.ApplyNumericPreviewToModel = Sub(value)
                                                       ApplySondeoAssayNumericValue(
                                                           capturedGroupIndex,
                                                           capturedUseRightDisplay,
                                                           SondeoAssayNumericProperty.ScaleValueForTenMetres,
                                                           value)
                                                   End Sub

        scaleProperty.ApplyNumericToModel = Sub(value)
                                                ApplySondeoAssayNumericValue(
                                                    capturedGroupIndex,
                                                    capturedUseRightDisplay,
                                                    SondeoAssayNumericProperty.ScaleValueForTenMetres,
                                                    value)
                                            End Sub
        properties.Add(scaleProperty)
    End Sub

    ''' <summary>
    ''' Validates one edited number against the other two settings on the same side, then commits a
    ''' changed copy of the settings. NaN, infinity, or an order violation causes a refresh instead
    ''' of a write, and the group is left unchanged. The subtract value must stay below both the
    ''' upper cutoff and the scale value. For example, with subtract 0.5, cutoff 2 and scale 1,
    ''' entering a subtract of 1 is rejected because 1 is not below 1. The cutoff and scale are not
    ''' compared with each other.
    ''' </summary>
    Private Sub ApplySondeoAssayNumericValue(groupIndex As Integer,
                                             useRightDisplay As Boolean,
                                             propertyType As SondeoAssayNumericProperty,
                                             value As Double)
        If _proyecto Is Nothing OrElse
           groupIndex < 0 OrElse
           groupIndex >= _proyecto.Sondeos.Groups.Count Then
            Return
        End If

        If Double.IsNaN(value) OrElse
           Double.IsInfinity(value) Then
            RefreshProjectInterface()
            Return
        End If

        Dim group = _proyecto.Sondeos.Groups(groupIndex)
        group.EnsureAssayDisplaySettings()

        Dim current = If(useRightDisplay,
            group.RightAssayDisplay,
            group.LeftAssayDisplay)

        ' Edits go to a clone, so the group's live settings stay untouched until ChangeProperty
        ' applies them.
        Dim updated = current.Clone()

        Select Case propertyType
            Case SondeoAssayNumericProperty.SubtractValue
                If value >= current.UpperCutoff OrElse
                   value >= current.ScaleValueForTenMetres Then
                    RefreshProjectInterface()
                    Return
                End If

                ' Differences under 1e-12 count as no change and return without refreshing, so
                ' re-applying the same value from an editor does nothing.
                If Math.Abs(current.SubtractValue - value) < 0.000000000001 Then
                    Return
                End If

                updated.SubtractValue = value

            Case SondeoAssayNumericProperty.UpperCutoff
                If value <= current.SubtractValue Then
                    RefreshProjectInterface()
                    Return
                End If

                If Math.Abs(current.UpperCutoff - value) < 0.000000000001 Then
                    Return
                End If

                updated.UpperCutoff = value

            Case SondeoAssayNumericProperty.ScaleValueForTenMetres
                If value <= current.SubtractValue Then
                    RefreshProjectInterface()
                    Return
                End If

                If Math.Abs(current.ScaleValueForTenMetres - value) < 0.000000000001 Then
                    Return
                End If

                updated.ScaleValueForTenMetres = value

            Case Else
                Return
        End Select
        ' Both branches are identical apart from the side they read and write.
        If useRightDisplay Then
            ProyectoGeom.GroupEditService.ChangeProperty(
                _proyecto,
                TipoEntidad.Sondeo,
                {groupIndex},
                Function(entityGroup)
                    ' The getter returns a clone so the value it hands to ChangeProperty is a
                    ' snapshot, unaffected by later edits to the group.
                    Dim typedGroup = DirectCast(entityGroup, SondeoGroup)
                    typedGroup.EnsureAssayDisplaySettings()
                    Return typedGroup.RightAssayDisplay.Clone()
                End Function,
                Sub(entityGroup, newValue)
                    ' The setter writes into the group's existing RightAssayDisplay object through
                    ' CopyFrom rather than assigning a new instance.
                    Dim typedGroup = DirectCast(entityGroup, SondeoGroup)
                    typedGroup.EnsureAssayDisplaySettings()
                    typedGroup.RightAssayDisplay.CopyFrom(newValue)
                End Sub,
                updated,
                TranslateDrawView("Command.ChangeAssayScale"))
        Else
            ProyectoGeom.GroupEditService.ChangeProperty(
                _proyecto,
                TipoEntidad.Sondeo,
                {groupIndex},
                Function(entityGroup)
                    Dim typedGroup = DirectCast(entityGroup, SondeoGroup)
                    typedGroup.EnsureAssayDisplaySettings()
                    Return typedGroup.LeftAssayDisplay.Clone()
                End Function,
                Sub(entityGroup, newValue)
                    Dim typedGroup = DirectCast(entityGroup, SondeoGroup)
                    typedGroup.EnsureAssayDisplaySettings()
                    typedGroup.LeftAssayDisplay.CopyFrom(newValue)
                End Sub,
                updated,
                TranslateDrawView("Command.ChangeAssayScale"))
        End If
    End Sub

#End Region 'Legacy Sondeo assay compatibility


End Class
