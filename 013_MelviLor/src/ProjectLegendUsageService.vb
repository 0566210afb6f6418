' Collects the legend names a project uses across block, drillhole (assay displays and lithology),
' point and layer groups, and keeps the project's list of legend overlay states consistent with
' that set. GetUsedLegendNames is the reference for everything else: GetOrCreateOverlayState
' refuses names outside it, and SynchronizeOverlayStates drops states whose name is no longer in
' it. Names are trimmed and compared ordinally without case throughout. SetLegendVisible and
' TransferOverlayVisibility modify states and may create them on demand.
' LoadOverlayLegendDefinition prefers a persisted XML legend and otherwise builds a categorical
' legend from lithology intervals named "<group> - Lito".
Imports GalvaRo.Boreholes
Imports GarmeRen
Imports RMFreeCore.Common
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Data
Imports RMFreeCore.Data.Factory
Imports MelviLor.ModeloGeometria

''' <summary>
''' Reconstruye las leyendas realmente utilizadas por el proyecto y sincroniza
''' el estado persistente de los overlays de leyenda para 2D y 3D.
''' </summary>
Public NotInheritable Class ProjectLegendUsageService

    ''' <summary>
    ''' Private constructor: every member is Shared, so no instance is ever needed.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Devuelve las leyendas usadas por el proyecto ordenadas alfabéticamente.
    ''' El inventario abarca bloques, sondeos primarios/secundarios, litología,
    ''' puntos y capas.
    ''' </summary>
    Public Shared Function GetUsedLegendNames(ByVal project As ProyectoGeom) As List(Of String)
        ' Names that differ only by case collapse into one entry, and the first spelling added is
        ' kept; "Cu" from a block group and "CU" from a point group give one "Cu".
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If project Is Nothing Then
            ' A null project yields an empty list rather than Nothing, so callers can iterate
            ' without checking.
            Return result.ToList()
        End If

        AddBlockLegends(project, result)
        AddDrillholeLegends(project, result)

        ' Deleted groups are skipped so their legends stop counting as used and their overlays get
        ' removed on the next synchronization.
        For Each pointGroup As PointGroup In project.Puntos.Groups
            If pointGroup.Deleted Then
                Continue For
            End If

            AddLegendName(result, pointGroup.ColorLegendName)
        Next

        For Each capaGroup As CapaGroup In project.Capas.Groups
            If capaGroup.Deleted Then
                Continue For
            End If

            AddLegendName(result, capaGroup.ColorLegendName)
        Next

        ' Sorting uses the current culture for display order, while deduplication above used
        ' ordinal rules.
        Return result.
            OrderBy(Function(legendName) legendName, StringComparer.CurrentCultureIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Elimina del proyecto overlays obsoletos y crea los pendientes para
    ''' las leyendas realmente usadas actualmente.
    ''' </summary>
    Public Shared Sub SynchronizeOverlayStates(ByVal project As ProyectoGeom)
        If project Is Nothing Then
            Return
        End If

        ' Rebuilt as a set so each overlay check below is a constant-time, case-insensitive
        ' lookup.
        Dim usedLegendNames As New HashSet(Of String)(
            GetUsedLegendNames(project),
            StringComparer.OrdinalIgnoreCase
        )

        ' Walks backwards so RemoveAt does not shift the indices still to be visited.
        For i As Integer = project.LegendOverlays.Count - 1 To 0 Step -1
            Dim state = project.LegendOverlays(i)
            ' Null entries and blank names are discarded along with legends no longer in use.
            If state Is Nothing OrElse
               String.IsNullOrWhiteSpace(state.LegendName) OrElse
               Not usedLegendNames.Contains(state.LegendName) Then
                project.LegendOverlays.RemoveAt(i)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Obtiene el estado persistente de una leyenda usada por el proyecto.
    ''' Si la leyenda sí está usada y todavía no tiene overlay, crea uno
    ''' oculto y compacto reutilizable por 2D y 3D.
    ''' </summary>
    Public Shared Function GetOrCreateOverlayState(ByVal project As ProyectoGeom,
                                                   ByVal legendName As String) As LegendOverlayState
        If project Is Nothing Then
            Return Nothing
        End If

        ' Trimming lets " Cu " find the same state as "Cu".
        Dim normalizedName = If(legendName, "").Trim()
        If normalizedName = "" Then
            Return Nothing
        End If

        ' Only used legends get a state; a state for any other name would be deleted by
        ' SynchronizeOverlayStates anyway.
        Dim usedLegendNames = GetUsedLegendNames(project)
        If Not usedLegendNames.Any(Function(currentName) _
                String.Equals(currentName, normalizedName, StringComparison.OrdinalIgnoreCase)) Then
            Return Nothing
        End If

        Dim existingState = project.LegendOverlays.
            FirstOrDefault(Function(state) _
                state IsNot Nothing AndAlso
                String.Equals(state.LegendName, normalizedName, StringComparison.OrdinalIgnoreCase))
        If existingState IsNot Nothing Then
            Return existingState
        End If

        ' New overlays cascade by the number already visible: 3 visible give spacing 0.105 and
        ' position 0.125; from 9 visible on (9 × 0.035 = 0.315) spacing is capped at 0.3, giving
        ' 0.32.
        Dim visibleCount = project.LegendOverlays.Where(
            Function(state) state IsNot Nothing AndAlso (state.Visible2D OrElse state.Visible3D)
        ).Count()
        Dim spacing As Double = Math.Min(0.3, visibleCount * 0.035)

        Dim newState As New LegendOverlayState() With {
            .LegendName = normalizedName,
            .Position2DX = 0.02 + spacing,
            .Position2DY = 0.02 + spacing,
            .Position3DX = 0.02 + spacing,
            .Position3DY = 0.02 + spacing
        }

        ' The state is stored in the project, so even a lookup leaves the new state persisted.
        project.LegendOverlays.Add(newState)
        Return newState
    End Function

    ''' <summary>
    ''' Actualiza la visibilidad de una leyenda en 2D o 3D, incluyendo leyendas
    ''' automáticas de litología que aún no tenían estado persistente.
    ''' </summary>
    Public Shared Function SetLegendVisible(ByVal project As ProyectoGeom,
                                            ByVal legendName As String,
                                            ByVal targetView As LegendOverlayView,
                                            ByVal visible As Boolean) As Boolean
        If project Is Nothing Then
            Return False
        End If

        ' Creates the state when the legend is used but has none yet; a blank or unused name ends
        ' here with False.
        Dim state = GetOrCreateOverlayState(project, legendName)
        If state Is Nothing Then
            Return False
        End If

        ' Returns True only when a flag actually changed; an unchanged value or any other view
        ' gives False.
        Select Case targetView
            Case LegendOverlayView.View2D
                If state.Visible2D = visible Then
                    Return False
                End If

                state.Visible2D = visible

            Case LegendOverlayView.View3D
                If state.Visible3D = visible Then
                    Return False
                End If

                state.Visible3D = visible

            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Indica si la leyenda está visible en la vista solicitada.
    ''' </summary>
    Public Shared Function IsLegendVisible(ByVal project As ProyectoGeom,
                                           ByVal legendName As String,
                                           ByVal targetView As LegendOverlayView) As Boolean
        If project Is Nothing Then
            Return False
        End If

        ' Read-only lookup that never creates a state, so a legend without one reads as hidden.
        Dim existingState = project.LegendOverlays.
            FirstOrDefault(Function(candidate) _
                candidate IsNot Nothing AndAlso
                String.Equals(candidate.LegendName, legendName, StringComparison.OrdinalIgnoreCase))

        If existingState Is Nothing Then
            Return False
        End If

        Select Case targetView
            Case LegendOverlayView.View2D
                Return existingState.Visible2D
            Case LegendOverlayView.View3D
                Return existingState.Visible3D
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Oculta todas las leyendas persistidas para la vista indicada.
    ''' </summary>
    Public Shared Sub HideAll(ByVal project As ProyectoGeom,
                              ByVal targetView As LegendOverlayView)
        If project Is Nothing Then
            Return
        End If

        ' Only the flag for the chosen view is cleared; states, positions and the other view's
        ' flag are kept.
        For Each state In project.LegendOverlays
            If state Is Nothing Then
                Continue For
            End If

            Select Case targetView
                Case LegendOverlayView.View2D
                    state.Visible2D = False
                Case LegendOverlayView.View3D
                    state.Visible3D = False
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Adds the legend of each non-deleted block group; a project without blocks adds nothing.
    ''' </summary>
    Private Shared Sub AddBlockLegends(ByVal project As ProyectoGeom,
                                       ByVal result As HashSet(Of String))
        If project.Bloques Is Nothing Then
            Return
        End If

        For Each group As BlockGroup In project.Bloques.Groups
            If group Is Nothing OrElse group.Deleted Then
                Continue For
            End If

            AddLegendName(result, group.ColorLegendName)
        Next

    End Sub

    Private Shared Sub AddDrillholeLegends(ByVal project As ProyectoGeom,
                                           ByVal result As HashSet(Of String))
        If project.Sondeos Is Nothing Then
            Return
        End If

        ' Index loop because GroupHasLithology fetches the group's drillholes by index.
        For groupIndex As Integer = 0 To project.Sondeos.Groups.Count - 1
            Dim group = project.Sondeos.Groups(groupIndex)
            If group Is Nothing OrElse group.Deleted Then
                Continue For
            End If

            group.EnsureAssayDisplaySettings()

            Dim rightDisplay = group.RightAssayDisplay
            ' The right display falls back to field/legend 1 and the left display to field/legend
            ' 2.
            AddDisplayedAssayLegend(result, group, rightDisplay, group.ColorFieldName1, group.ColorLegendName1)

            Dim leftDisplay = group.LeftAssayDisplay
            AddDisplayedAssayLegend(result, group, leftDisplay, group.ColorFieldName2, group.ColorLegendName2)

            ' The lithology legend counts as used only when at least one drillhole in the group
            ' has intervals.
            If GroupHasLithology(project, groupIndex) Then
                AddLegendName(result, GetLithologyLegendName(group))
            End If
        Next

    End Sub

    ''' <summary>
    ''' Resolves the legend a single enabled assay display shows, falling back to the older
    ''' per-group field and legend values.
    ''' </summary>
    Private Shared Sub AddDisplayedAssayLegend(ByVal result As HashSet(Of String),
                                               ByVal group As SondeoGroup,
                                               ByVal display As SondeoAssayDisplaySettings,
                                               ByVal legacyField As String,
                                               ByVal legacyLegend As String)
        If display Is Nothing OrElse Not display.Enabled Then
            Return
        End If

        ' A blank display field falls back to the legacy field.
        Dim fieldName = If(String.IsNullOrWhiteSpace(display.FieldName), legacyField, display.FieldName)
        ' The resolved field must exist among the group's assay fields (trimmed,
        ' case-insensitive); otherwise the display contributes no legend.
        Dim definition = group.AssayFields.FirstOrDefault(
            Function(candidate) candidate IsNot Nothing AndAlso
                                 String.Equals(candidate.Name?.Trim(), fieldName?.Trim(), StringComparison.OrdinalIgnoreCase)
        )
        If definition Is Nothing Then
            Return
        End If

        Dim legendName = display.LegendName
        If String.IsNullOrWhiteSpace(legendName) Then
            ' The legacy legend applies only when the display shows the legacy field: with display
            ' field blank, legacy field "Au" and legacy legend "AuLeg", the result is "AuLeg";
            ' with display field "Cu" it is Cu's default legend.
            If String.Equals(fieldName?.Trim(), legacyField?.Trim(), StringComparison.OrdinalIgnoreCase) Then
                legendName = legacyLegend
            End If
        End If

        If String.IsNullOrWhiteSpace(legendName) Then
            legendName = definition.DefaultLegendName
        End If

        AddLegendName(result, legendName)

    End Sub

    ''' <summary>
    ''' Carga una leyenda de overlay priorizando archivos XML persistidos y
    ''' recurriendo a la leyenda derivada de litología cuando corresponde.
    ''' </summary>
    Public Shared Function LoadOverlayLegendDefinition(ByVal project As ProyectoGeom,
                                                       ByVal legendName As String) As LegendDefinition
        Dim normalizedName = If(legendName, "").Trim()
        If normalizedName = "" Then
            Return Nothing
        End If

        ' A persisted XML legend takes precedence even over a name that matches a lithology
        ' legend.
        Dim fileLegend = LegendsXmlReader.LoadLegendDefinition(RecMinPaths.AppDrawPath, normalizedName)
        If fileLegend IsNot Nothing Then
            Return fileLegend
        End If

        ' Also reached with a null project, which CreateLithologyLegendDefinition turns into
        ' Nothing.
        Return CreateLithologyLegendDefinition(project, normalizedName)
    End Function

    Private Shared Function GetLithologyLegendName(ByVal group As SondeoGroup) As String
        ' Group "Norte" gives "Norte - Lito"; an unnamed group gives "Sondeos - Lito". Groups with
        ' equal names share one legend name.
        Dim groupName = (If(group?.Name, "")).Trim()
        If groupName = "" Then
            groupName = "Sondeos"
        End If

        Return groupName & " - Lito"

    End Function

    Private Shared Function GroupHasLithology(ByVal project As ProyectoGeom,
                                              ByVal groupIndex As Integer) As Boolean
        If project Is Nothing OrElse project.Sondeos Is Nothing Then
            Return False
        End If

        ' True when any drillhole of the group has a non-empty lithology list.
        Return project.Sondeos.GetSondeosOfGroup(groupIndex).
            Any(Function(sondeo) sondeo IsNot Nothing AndAlso sondeo.Lithologias IsNot Nothing AndAlso sondeo.Lithologias.Count > 0)

    End Function

    ''' <summary>
    ''' Construye la leyenda derivada de intervalos litológicos usando los
    ''' mismos colores y etiquetas de la leyenda automática.
    ''' </summary>
    Private Shared Function CreateLithologyLegendDefinition(ByVal project As ProyectoGeom,
                                                            ByVal legendName As String) As LegendDefinition
        If project Is Nothing OrElse project.Sondeos Is Nothing Then
            Return Nothing
        End If

        ' The first non-deleted group whose derived name matches is used; if that group has no
        ' intervals the result is Nothing, and later groups are not tried.
        For groupIndex As Integer = 0 To project.Sondeos.Groups.Count - 1
            Dim group = project.Sondeos.Groups(groupIndex)
            If group Is Nothing OrElse group.Deleted Then
                Continue For
            End If

            Dim currentLegendName = GetLithologyLegendName(group)
            If Not String.Equals(currentLegendName, legendName, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If

            Dim intervals = project.Sondeos.GetSondeosOfGroup(groupIndex).
                Where(Function(sondeo) sondeo IsNot Nothing AndAlso sondeo.Lithologias IsNot Nothing).
                SelectMany(Function(sondeo) sondeo.Lithologias).
                Where(Function(interval) interval IsNot Nothing).
                ToList()

            If intervals.Count = 0 Then
                Return Nothing
            End If

            ' Categorical legend: one item per distinct lithology, with gray for null values.
            Dim definition As New LegendDefinition() With {
                .Name = currentLegendName,
                .IsNumeric = False,
                .IsInterval = False,
                .NullColor = Color.Gray.ToArgb()
            }

            ' Deduplicates by IdItem when nonzero, otherwise by trimmed Valor, keeping the first
            ' interval's color; two intervals with IdItem 5 and different colors give one item in
            ' the first color.
            Dim sortedIntervals = intervals.
                GroupBy(Function(interval)
                            If interval.IdItem <> 0 Then
                                Return "ID:" & interval.IdItem.ToString(
                                    Globalization.CultureInfo.InvariantCulture)
                            End If

                            Return "VALUE:" & If(interval.Valor, "").Trim()
                        End Function,
                        StringComparer.OrdinalIgnoreCase).
                Select(Function(grouping) grouping.First()).
                OrderBy(Function(interval) If(interval.Valor, ""), StringComparer.CurrentCultureIgnoreCase).
                ToList()

            ' Sorted by Valor so items appear alphabetically.
            For Each interval In sortedIntervals

                ' Label falls back from Valor to Descripcion to the IdItem number.
                Dim exactValue = If(interval.Valor, "").Trim()

                If exactValue = "" Then
                    exactValue = If(interval.Descripcion, "").Trim()
                End If

                If exactValue = "" Then
                    exactValue = interval.IdItem.ToString(Globalization.CultureInfo.CurrentCulture)
                End If

                definition.Items.Add(New LegendItem() With {
                    .ExactValue = exactValue,
                    .ColorArgb = ConvertLithologyColorToArgb(interval.ColorArgb)
                })
            Next

            ' Returns from inside the loop once the matching group is built.
            Return definition
        Next

        Return Nothing
    End Function

    Private Shared Function ConvertLithologyColorToArgb(ByVal oleColor As Integer) As Integer
        Return SondeoIntervalColor.ToArgb(oleColor)
    End Function

    ''' <summary>
    ''' Transfiere la visibilidad de una leyenda originalmente usada a su
    ''' nuevo nombre cuando se edita la leyenda de un grupo. Esto permite
    ''' que ambos flujos de dibujo sigan mostrándola correctamente.
    ''' </summary>
    Public Shared Sub TransferOverlayVisibility(ByVal project As ProyectoGeom,
                                                ByVal oldLegendName As String,
                                                ByVal newLegendName As String)
        If project Is Nothing Then
            Return
        End If

        Dim normalizedOldName = If(oldLegendName, "").Trim()
        Dim normalizedNewName = If(newLegendName, "").Trim()

        ' Blank or equal names leave nothing to move; only stale states are cleaned.
        If normalizedOldName = "" OrElse
           normalizedNewName = "" OrElse
           String.Equals(normalizedOldName, normalizedNewName, StringComparison.OrdinalIgnoreCase) Then
            SynchronizeOverlayStates(project)
            Return
        End If

        Dim oldState = project.LegendOverlays.
            FirstOrDefault(Function(state) _
                state IsNot Nothing AndAlso
                String.Equals(state.LegendName, normalizedOldName, StringComparison.OrdinalIgnoreCase))

        ' A missing or fully hidden old state has no visibility to carry over.
        If oldState Is Nothing OrElse (Not oldState.Visible2D AndAlso Not oldState.Visible3D) Then
            SynchronizeOverlayStates(project)
            Return
        End If

        Dim newState = project.LegendOverlays.
            FirstOrDefault(Function(state) _
                state IsNot Nothing AndAlso
                String.Equals(state.LegendName, normalizedNewName, StringComparison.OrdinalIgnoreCase))
        ' Recorded before creation so the merge-or-copy branch below knows whether the state
        ' existed.
        Dim hadExistingState = newState IsNot Nothing

        If newState Is Nothing Then
            ' GetOrCreateOverlayState yields Nothing unless the new name is already used, so the
            ' group's legend must be changed before this call.
            newState = GetOrCreateOverlayState(project, normalizedNewName)
        End If

        If newState Is Nothing Then
            SynchronizeOverlayStates(project)
            Return
        End If

        ' An existing state keeps its layout and only gains visibility by OR; a new state copies
        ' the old layout and flags entirely.
        If hadExistingState Then
            newState.Visible2D = newState.Visible2D OrElse oldState.Visible2D
            newState.Visible3D = newState.Visible3D OrElse oldState.Visible3D
        Else
            newState.Visible2D = oldState.Visible2D
            newState.Visible3D = oldState.Visible3D
            newState.Position2DX = oldState.Position2DX
            newState.Position2DY = oldState.Position2DY
            newState.Position3DX = oldState.Position3DX
            newState.Position3DY = oldState.Position3DY
            newState.IsCollapsed = oldState.IsCollapsed
            newState.IsLocked = oldState.IsLocked
        End If

        ' Removes the old state if its legend is no longer used.
        SynchronizeOverlayStates(project)

    End Sub

    Private Shared Sub AddLegendName(ByVal result As HashSet(Of String),
                                     ByVal legendName As String)
        ' Trims and skips blank names so empty legend fields never enter the set.
        Dim normalizedName = If(legendName, "").Trim()
        If normalizedName = "" Then
            Return
        End If

        result.Add(normalizedName)

    End Sub

End Class
