' Provides the drawing view's context-menu handlers and the logic that decides which menu items
' appear. Opening the menu rebuilds every item's visibility, enabled state and localized header
' from the current selection and the shared _proyecto. Clicks on the triangulation items pass the
' first selected node's group index to the hosting MainWindow. Inverting faces runs as a command
' through the project and then refreshes the 3D and 2D views, and copying goes to the internal
' RecMin clipboard. Each handler checks its own conditions again instead of relying on the menu
' having hidden the item.
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Markup
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Media3D
Imports HelixToolkit.Wpf.SharpDX
Imports MelviLor
Imports MelviLor.ModeloGeometria
Imports GarmeRen
Imports RMFreeCore.Models
Imports RMFreeCore.Localization
Imports RMFreeCore.Services
Imports RMFreeForms
Imports DalleTo
Imports WpfRecMin.ModeloNodos
Imports System.Windows.Threading

Partial Public Class DrawViewWinForms
    Inherits UserControl

    ''' <summary>
    ''' Acts only when every selected node is an editable triangle node; a mixed selection changes
    ''' nothing, even if some of it qualifies.
    ''' </summary>
    Private Sub CtxInvertirCaras_Click(sender As Object, e As RoutedEventArgs)

        If _proyecto Is Nothing Then Exit Sub

        ' Collects the qualifying triangle nodes first so that an empty result can exit before the
        ' stricter whole-selection check.
        Dim triangleNodes = SelectedNodes _
            .Where(Function(node) node IsNot Nothing AndAlso node.Tipo = TipoEntidad.Triangulo AndAlso IsNodeEditable(node)) _
            .ToList()

        If triangleNodes.Count = 0 Then Exit Sub

        ' Rejects partial selections: with two editable triangles and one line selected,
        ' triangleNodes has two entries but this test exits.
        If SelectedNodes.Any(Function(node) node Is Nothing OrElse node.Tipo <> TipoEntidad.Triangulo OrElse Not IsNodeEditable(node)) Then
            Exit Sub
        End If

        ' Reduces the nodes to group indices, merging several nodes of one group and dropping
        ' indices outside the project's triangle groups; with indices 3, 3, 7 and five groups,
        ' only 3 is kept.
        Dim groupIndices = triangleNodes _
            .Select(Function(node) node.GroupIndex) _
            .Distinct() _
            .Where(Function(groupIndex) groupIndex >= 0 AndAlso groupIndex < _proyecto.Triangulos.Groups.Count) _
            .ToList()

        If groupIndices.Count = 0 Then Exit Sub

        ' The command receives a localized display name from the DrawView translations.
        Dim command = New InvertTriangleFacesCommand(_proyecto, groupIndices, TranslateDrawView("Command.InvertTriangleFaces"))
        ' The change goes through the project's EjecutarComando rather than editing the groups
        ' directly.
        _proyecto.EjecutarComando(command)

        ' Only the groups the command touched are rebuilt in the 3D view; the whole 2D drawing is
        ' then redrawn, and each refresh is skipped when its target is Nothing.
        If View3D IsNot Nothing Then
            For Each groupIndex In groupIndices
                View3D.RefrescarGrupoTriangulos3D(groupIndex)
            Next
        End If

        _frm?.RefrescarDibujo()

    End Sub

    ''' <summary>
    ''' Uses only the first selected node; if it is a point node, its group is passed to the
    ''' MainWindow hosting this control, and nothing happens when the control is not inside a
    ''' MainWindow.
    ''' </summary>
    Private Sub ctxTriangularPuntos_Click(sender As Object, e As RoutedEventArgs)

        Dim root As NodeVM = SelectedNodes.FirstOrDefault()

        If root IsNot Nothing AndAlso root.Tipo = TipoEntidad.Punto Then
            Dim mainWin = TryCast(Window.GetWindow(Me), MainWindow)
            mainWin?.TriangularGrupoDePuntos(Me, root.GroupIndex)
        End If

    End Sub

    ''' <summary>
    ''' Same delegation pattern as the point triangulation, but for surface nodes, calling the
    ''' regular-surface triangulation.
    ''' </summary>
    Private Sub ctxTriangularSuperficieRegular_Click(sender As Object, e As RoutedEventArgs)

        Dim root As NodeVM = SelectedNodes.FirstOrDefault()

        If root IsNot Nothing AndAlso root.Tipo = TipoEntidad.Superficie Then
            Dim mainWin = TryCast(Window.GetWindow(Me), MainWindow)
            mainWin?.TriangularSuperficieRegular(Me, root.GroupIndex)
        End If

    End Sub

    ''' <summary>
    ''' Surface node delegation to the constrained variant of the regular triangulation.
    ''' </summary>
    Private Sub ctxTriangularSuperficieRegularConstrained_Click(sender As Object, e As RoutedEventArgs)

        Dim root As NodeVM = SelectedNodes.FirstOrDefault()

        If root IsNot Nothing AndAlso root.Tipo = TipoEntidad.Superficie Then
            Dim mainWin = TryCast(Window.GetWindow(Me), MainWindow)
            mainWin?.TriangularSuperficieRegularConstrained(Me, root.GroupIndex)
        End If

    End Sub

    ''' <summary>
    ''' Surface node delegation to the plain surface triangulation.
    ''' </summary>
    Private Sub ctxTriangularSuperficie_Click(sender As Object, e As RoutedEventArgs)

        Dim root As NodeVM = SelectedNodes.FirstOrDefault()

        If root IsNot Nothing AndAlso root.Tipo = TipoEntidad.Superficie Then
            Dim mainWin = TryCast(Window.GetWindow(Me), MainWindow)
            mainWin?.TriangularSuperficie(Me, root.GroupIndex)
        End If

    End Sub

    ''' <summary>
    ''' Surface node delegation to the constrained triangulation with a fixed 0.0 as the third
    ''' argument; the detailed handler passes a user-entered positive value in that position
    ''' instead.
    ''' </summary>
    Private Sub ctxTriangularSuperficieConstrained_Click(sender As Object, e As RoutedEventArgs)

        Dim root As NodeVM = SelectedNodes.FirstOrDefault()

        If root IsNot Nothing AndAlso root.Tipo = TipoEntidad.Superficie Then
            Dim mainWin = TryCast(Window.GetWindow(Me), MainWindow)
            mainWin?.TriangularSuperficieConstrained(Me, root.GroupIndex, 0.0)
        End If

    End Sub

    ''' <summary>
    ''' Looks up keys in the "MainWindow" section of the localization service, so the detailed
    ''' triangulation prompt shares its texts with the main window.
    ''' </summary>
    Private Function TranslateMainWindow(key As String) As String
        Return LocalizationService.T("MainWindow", key)
    End Function

    ''' <summary>
    ''' Asks for a maximum segment length before running the constrained triangulation on the first
    ''' selected surface node.
    ''' </summary>
    Private Sub ctxTriangularSuperficieConstrainedDetallada_Click(sender As Object, e As RoutedEventArgs)
        Dim root As NodeVM = SelectedNodes.FirstOrDefault()

        If root IsNot Nothing AndAlso root.Tipo = TipoEntidad.Superficie Then
            ' InputBox proposes "5" and returns an empty string when the user cancels, which the
            ' check below treats as abandoning the operation.
            Dim value = Microsoft.VisualBasic.Interaction.InputBox(
                TranslateMainWindow("Triangulation.MaxSegmentLengthPrompt"),
                TranslateMainWindow("Triangulation.DetailedConstrainedTitle"),
                "5")
            Dim parsed As Double
            ' Parses with the current culture, so "2,5" is accepted on a comma-decimal system;
            ' blank, unparsable, zero or negative input ends the handler silently, and "0" fails
            ' only the final test.
            If Not String.IsNullOrWhiteSpace(value) AndAlso
               Double.TryParse(value, NumberStyles.Float, CultureInfo.CurrentCulture, parsed) AndAlso
               parsed > 0 Then
                Dim mainWin = TryCast(Window.GetWindow(Me), MainWindow)
                mainWin?.TriangularSuperficieConstrained(Me, root.GroupIndex, parsed)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on every opening of the menu; localization is reapplied first so any header not set
    ''' below is current, then the selection is summarized once and reused for every item.
    ''' </summary>
    Private Sub ContextMenu_Opened(sender As Object, e As RoutedEventArgs)

        ApplyLocalization()

        Dim cm As ContextMenu = TryCast(sender, ContextMenu)

        ' A sender that is not a ContextMenu leaves every item untouched.
        If cm Is Nothing Then Exit Sub

        Dim selectionSummary = BuildSelectionSummary()

        SetMenuItemVisible(ctxRecortarVisibles, CanClipSelectedClosedLine())
        ' The raster conversion item is shown whenever a raster is selected, but is enabled only
        ' while its file still exists on disk.
        ctxConvertRaster.Header = RasterConversionDialog.T("Menu")
        Dim selectedRaster = SelectedRasterForConversion()
        SetMenuItemVisible(ctxConvertRaster, selectedRaster IsNot Nothing)
        ctxConvertRaster.IsEnabled = selectedRaster IsNot Nothing AndAlso File.Exists(selectedRaster.FilePath)
        SetMenuItemVisible(ctxRecortarVisiblesExterior, CanClipSelectedClosedLine())
        SetMenuItemVisible(ctxActivarDentro, CanClipSelectedClosedLine())
        SetMenuItemVisible(ctxActivarFuera, CanClipSelectedClosedLine())
        ctxPointFieldFilter.Header = PointFieldFilterDialog.T("Title")
        ' Single() cannot throw here because the Count = 1 test short-circuits first.
        SetMenuItemVisible(ctxPointFieldFilter, SelectedNodes.Count = 1 AndAlso SelectedNodes.Single().Tipo = TipoEntidad.Punto AndAlso PointFieldFilterOperations.Available(_proyecto, SelectedNodes.Single().GroupIndex))
        SetMenuItemVisible(ctxDesactivarDentro, CanClipSelectedClosedLine())
        SetMenuItemVisible(ctxDesactivarFuera, CanClipSelectedClosedLine())
        ' rootNode is set only for a single selection; the many items that test rootNode therefore
        ' stay hidden or disabled when several nodes are selected.
        Dim rootNode As NodeVM = If(selectionSummary.Count = 1, selectionSummary.SelectedNodes.First(), Nothing)
        ConfigureSondeoCatalogMenu()
        ' Drillholes whose source is unavailable keep their lithology colours in the project.
        ctxLocalLithologyColors.Header = LocalLithologyColorsDialog.T("Title")
        SetMenuItemVisible(ctxLocalLithologyColors, rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Sondeo AndAlso LocalLithologyColorOperations.Available(_proyecto, rootNode.GroupIndex))
        ctxSaveSondeoSelection.Header = RMFreeForms.SondeoNamedSelectionsDialog.T("SaveTitle")
        SetMenuItemVisible(ctxSaveSondeoSelection, rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Sondeo)
        ' Saving a named drillhole selection stays visible for any drillhole node but is disabled
        ' unless the catalog is editable, and the tooltip explains why only in that disabled
        ' state.
        ctxSaveSondeoSelection.IsEnabled = CanEditSondeoCatalog()
        ctxSaveSondeoSelection.ToolTip = If(ctxSaveSondeoSelection.IsEnabled, Nothing, RMFreeForms.SondeoNamedSelectionsDialog.T("NoSource"))
        ctxSondeoSearch.Header = SondeoSearchWindow.T("Title")
        SetMenuItemVisible(ctxSondeoSearch, rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Sondeo)
        ' Search needs a drillhole group that is not deleted and holds at least one entry.
        ctxSondeoSearch.IsEnabled = rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Sondeo AndAlso Not _proyecto.Sondeos.Groups(rootNode.GroupIndex).Deleted AndAlso _proyecto.Sondeos.Groups(rootNode.GroupIndex).Count > 0
        ctxSondeoGridPlanning.Header = SondeoGridPlanningWindow.T("Title")
        SetMenuItemVisible(ctxSondeoGridPlanning, rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Sondeo)
        ' Planning is possible only when the group's data source context is a
        ' SondeoDataSourceContext; any other context yields Nothing.
        Dim gridPlanningContext = If(rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Sondeo,
                                     TryCast(_proyecto.Sondeos.Groups(rootNode.GroupIndex).DataSourceContext, SondeoDataSourceContext),
                                     Nothing)
        ' rootNode.GroupIndex is read only when the context has a Deposit, which implies rootNode
        ' is a drillhole node, so AndAlso keeps this from touching Nothing.
        ctxSondeoGridPlanning.IsEnabled = gridPlanningContext?.Deposit IsNot Nothing AndAlso Not _proyecto.Sondeos.Groups(rootNode.GroupIndex).Deleted
        ctxPentahedral.Header = PentahedralDialog.T("Title")
        ctxPentahedralInitial.Header = PentahedralDialog.T("InitialMenu")
        ctxPentahedralExtend.Header = PentahedralDialog.T("ExtendMenu")
        ctxPentahedralGrid.Header = PentahedralDialog.T("GridMenu")
        SetMenuItemVisible(ctxPentahedralInitial, rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Sondeo)
        ' Extend and grid are enabled from the project as a whole: any triangle group that is not
        ' deleted, is active and is non-empty qualifies, whatever is selected.
        Dim hasExtendBoundaries = _proyecto IsNot Nothing AndAlso _proyecto.Triangulos.Groups.Any(Function(g) Not g.Deleted AndAlso g.Active AndAlso g.Count > 0)
        ctxPentahedralExtend.IsEnabled = hasExtendBoundaries
        ctxPentahedralGrid.IsEnabled = hasExtendBoundaries
        ' The parent pentahedral item is shown or hidden by PentahedralOperations.Available for
        ' the single selected entity, independently of its sub-items.
        SetMenuItemVisible(ctxPentahedral, rootNode IsNot Nothing AndAlso PentahedralOperations.Available(_proyecto, New EntityRef With {.Tipo = rootNode.Tipo, .GroupIndex = rootNode.GroupIndex}))

        Dim canGenerateFromSupLin As Boolean = rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Linea

        SetMenuItemVisible(ctxGenerateSupFromLin, canGenerateFromSupLin)
        ctxGenerateSupFromLin.IsEnabled = rootNode IsNot Nothing AndAlso rootNode.IsActive
        SetMenuItemVisible(ctxTriangulateClosedLines, CanTriangulateClosedLines)

        ' --- Numerar (con vertice-index ya asignado de antes)y exportar vértices de Línea---
        SetMenuItemVisible(ctxNumberAndExportVertices, rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Linea)

        '--- Modelo de cámara según las líneas. 
        SetMenuItemVisible(ctxCameraLine, EstaEnVista3D AndAlso rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Linea)
        ' Shown only in 3D view for a line node; enabled when that line group exists, is not
        ' deleted and has at least one line.
        ctxCameraLine.IsEnabled = rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Linea AndAlso _proyecto IsNot Nothing AndAlso _proyecto.GetGroup(rootNode.Tipo, rootNode.GroupIndex) IsNot Nothing AndAlso Not _proyecto.GetGroup(rootNode.Tipo, rootNode.GroupIndex).Deleted AndAlso _proyecto.Lineas.Groups(rootNode.GroupIndex).Count > 0
        ' Stays disabled while _numberingLine is set, in addition to the availability check.
        ctxNumberAndExportVertices.IsEnabled = Not _numberingLine AndAlso rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Linea AndAlso LineVertexExportOperations.Available(_proyecto, rootNode.GroupIndex)

        ' --- Blocks / Pit optimization ---
        SetMenuItemVisible(ctxPitOptimization, selectionSummary.Count = 1 AndAlso rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Bloque)
        ' Pit optimization also becomes disabled while PitJob reports a lock on this project or
        ' any running job.
        ctxPitOptimization.IsEnabled = CanOptimizePitNode(rootNode) AndAlso Not PitJob.Locks(_proyecto) AndAlso Not PitJob.HasRunning()

        ' --- Reporte de bloques incluido en la anotación del grupo ---
        '--- Tabla resumen por bloque de leyes del reporte de bloques incluido en la anotación del grupo ---
        SetMenuItemVisible(ctxBlockReportNote, rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Bloque)
        ' The two block-report items use different availability checks: the active report uses
        ' BlockReportTableOperations, while the note, grade-tonnage and database conversion items
        ' all use BlockReportOperations.
        SetMenuItemVisible(ctxBlockActiveReport, rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Bloque)
        ctxBlockActiveReport.IsEnabled = rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Bloque AndAlso BlockReportTableOperations.Available(_proyecto, rootNode.GroupIndex)
        ctxBlockReportNote.IsEnabled = rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Bloque AndAlso BlockReportOperations.Available(_proyecto, rootNode.GroupIndex)
        SetMenuItemVisible(ctxGradeTonnage, rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Bloque)
        ctxGradeTonnage.IsEnabled = rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Bloque AndAlso BlockReportOperations.Available(_proyecto, rootNode.GroupIndex)
        SetMenuItemVisible(ctxConvertBlockDatabase, rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Bloque)
        ctxConvertBlockDatabase.IsEnabled = rootNode IsNot Nothing AndAlso rootNode.Tipo = TipoEntidad.Bloque AndAlso BlockReportOperations.Available(_proyecto, rootNode.GroupIndex)

        ' One CanCopy check serves both directions: a line node offers copy-as-surface and a
        ' surface node offers copy-as-line.
        Dim canCopyAsOther As Boolean = rootNode IsNot Nothing AndAlso LineSurfaceCopyOperations.CanCopy(_proyecto, New EntityRef With {.Tipo = rootNode.Tipo, .GroupIndex = rootNode.GroupIndex})
        SetMenuItemVisible(ctxCopyAsSurface, canCopyAsOther AndAlso rootNode.Tipo = TipoEntidad.Linea)
        SetMenuItemVisible(ctxCopyAsLine, canCopyAsOther AndAlso rootNode.Tipo = TipoEntidad.Superficie)
        SetMenuItemVisible(ctxGenerarModelo3D, CanGenerateSelectedSectionLoft())
        SetMenuItemVisible(ctxSurfaceBoundary, CanGenerateSelectedBoundary())
        SetMenuItemVisible(ctxSaveDatabaseLines, CanSaveDatabaseLines())
        SetMenuItemVisible(ctxLineOffset, CanGenerateLineOffset())

        ctxAlongLineProfiles.Header = AlongLineProfilesDialog.T("Menu")
        SetMenuItemVisible(ctxAlongLineProfiles, CanGenerateAlongLineProfiles())

        ' The lithology, implicit lithology and roof/base models require a non-empty selection
        ' made only of active drillhole nodes.
        SetMenuItemVisible(ctxLithologyModel, selectionSummary.Count > 0 AndAlso selectionSummary.SelectedNodes.All(Function(n) n.Tipo = TipoEntidad.Sondeo AndAlso n.IsActive))
        SetMenuItemVisible(ctxBlockInterpolation, CanInterpolateBlockNodes(selectionSummary.SelectedNodes))
        SetMenuItemVisible(ctxGenerateComposites, CanGenerateCompositeNodes(selectionSummary.SelectedNodes))
        ctxEditEllipsoid.Header = EllipsoidDialog.T("Edit")
        SetMenuItemVisible(ctxEditEllipsoid, selectionSummary.Count = 1 AndAlso selectionSummary.SelectedNodes.Any(Function(n) n.Tipo = TipoEntidad.Triangulo AndAlso EllipsoidOperations.Available(_proyecto, n.GroupIndex)))
        SetMenuItemVisible(ctxImplicitLithology, selectionSummary.Count > 0 AndAlso selectionSummary.SelectedNodes.All(Function(n) n.Tipo = TipoEntidad.Sondeo AndAlso n.IsActive))
        ' The advanced implicit lithology item is always hidden.
        SetMenuItemVisible(ctxAdvancedImplicitLithology, False)
        SetMenuItemVisible(ctxRoofBaseModel, selectionSummary.Count > 0 AndAlso selectionSummary.SelectedNodes.All(Function(n) n.Tipo = TipoEntidad.Sondeo AndAlso n.IsActive))
        ctxEditarNota.Header = NoteDialog.T("Edit")
        SetMenuItemVisible(ctxEditarNota, selectionSummary.Count = 1 AndAlso selectionSummary.SelectedNodes.Any(Function(n) n.Tipo = TipoEntidad.Nota))
        ' Editing a note is shown for a single note node but enabled only when that node is
        ' active.
        ctxEditarNota.IsEnabled = selectionSummary.Count = 1 AndAlso selectionSummary.SelectedNodes.All(Function(n) n.IsActive)

        ' --- Exportar grupo(s) a KML ---
        Dim canExportKml As Boolean = selectionSummary.Count > 0
        ' canExportKml simply means something is selected, and is reused below to enable the
        ' visibility and activation items.
        SetMenuItemVisible(ctxExportKml, canExportKml)  ' visible cuando hay algo seleccionado
        SetMenuItemVisible(ctxExportarBloquesCsv, CanExportSelectedBlocks())

        '--- Calculo de Volumen de la Topografia 3 ---
        SetMenuItemVisible(ctxVolumenT3, _proyecto IsNot Nothing AndAlso selectionSummary.Count = 1 AndAlso selectionSummary.SelectedNodes.Any(Function(node)
                                                                                                                                                Return node.Tipo = TipoEntidad.Triangulo AndAlso
                                                                                                                                                    _proyecto.GetGroup(node.Tipo, node.GroupIndex) IsNot Nothing AndAlso
                                                                                                                                                    Not _proyecto.GetGroup(node.Tipo, node.GroupIndex).Deleted AndAlso
                                                                                                                                                    _proyecto.GetGroup(node.Tipo, node.GroupIndex).Visible
                                                                                                                                            End Function))

        ' isEditable requires a non-empty selection with every node editable; it gates inverting,
        ' merging, triangulation, colour, delete, copy and texture items.
        Dim isEditable As Boolean = canExportKml AndAlso selectionSummary.SelectedNodes.All(Function(node) IsNodeEditable(node))
        ' Mirrors the guard in CtxInvertirCaras_Click, so the item appears exactly when the click
        ' would act, assuming the group indices are valid.
        Dim canInvertFaces As Boolean = isEditable AndAlso selectionSummary.Count > 0 AndAlso selectionSummary.SelectedNodes.All(Function(node) node.Tipo = TipoEntidad.Triangulo)
        Dim canMerge As Boolean = isEditable AndAlso CanMergeSelectedEntities(selectionSummary)
        Dim canTriangulatePts As Boolean = isEditable AndAlso CanTriangulatePoints(selectionSummary)
        Dim canTriangulateSurf As Boolean = isEditable AndAlso CanTriangulateSurface(selectionSummary)

        SetMenuItemVisible(ctxInvertirCaras, canInvertFaces)

        SetMenuItemVisible(ctxFusionar, canMerge)
        ' All five surface triangulation variants share one flag, and the separator appears when
        ' either the point or the surface group of items is shown.
        SetSeparatorVisible(sepTriangulacion, canTriangulatePts OrElse canTriangulateSurf)
        SetMenuItemVisible(ctxTriangularPuntos, canTriangulatePts)
        SetMenuItemVisible(ctxTriangularSuperficie, canTriangulateSurf)
        SetMenuItemVisible(ctxTriangularSuperficieConstrained, canTriangulateSurf)
        SetMenuItemVisible(ctxTriangularSuperficieConstrainedDetallada, canTriangulateSurf)
        SetMenuItemVisible(ctxTriangularSuperficieRegular, canTriangulateSurf)
        SetMenuItemVisible(ctxTriangularSuperficieRegularConstrained, canTriangulateSurf)

        ctxVisible.IsEnabled = canExportKml
        ctxInvisible.IsEnabled = canExportKml
        ctxActivar.IsEnabled = canExportKml
        ctxDesactivar.IsEnabled = canExportKml

        ctxCambiarColor.IsEnabled = isEditable
        ctxBorrar.IsEnabled = isEditable
        ctxCopiar.IsEnabled = isEditable

        ' Both texture flags also depend on isEditable; the configure item follows the remove
        ' flag, so it appears only when a texture can be removed.
        Dim canApplyTex As Boolean = isEditable AndAlso CanApplyTexture(selectionSummary)
        Dim canRemoveTex As Boolean = isEditable AndAlso CanRemoveTexture(selectionSummary)

        SetMenuItemVisible(ctxAplicarTextura, canApplyTex)
        SetMenuItemVisible(ctxQuitarTextura, canRemoveTex)
        SetMenuItemVisible(ctxConfigurarTexturas, canRemoveTex)

        Dim hasTriangleEntities As Boolean = isEditable AndAlso selectionSummary.HasTriangulos
        SetMenuItemVisible(ctxNaturalTexture, hasTriangleEntities)

        ' The texture separator is shown when any of the three texture-related items is visible.
        SetSeparatorVisible(sepTextura, canApplyTex OrElse canRemoveTex OrElse hasTriangleEntities)

        ' Paste is enabled for RecMin data on the clipboard and also for any plain text.
        ctxPegar.IsEnabled = RecMinImporter.HayDatosRecMinEnClipboard() OrElse Clipboard.ContainsText()

        ' These two separators are forced visible, and NormalizeContextMenuSeparators runs last so
        ' it sees the final visibility of every item.
        SetSeparatorVisible(sepVis1, True)
        SetSeparatorVisible(sepFinal, True)
        NormalizeContextMenuSeparators(cm)

    End Sub

    ''' <summary>
    ''' Maps a Boolean to the localized "Value.Yes" or "Value.No" text.
    ''' </summary>
    Private Function TranslateBoolean(value As Boolean) As String
        Return TranslateDrawView(If(value, "Value.Yes", "Value.No"))
    End Function

    ''' <summary>
    ''' Most types use DrawView keys, layers and notes borrow their dialog titles, and any other
    ''' enum value falls back to its name.
    ''' </summary>
    Private Function TranslateEntityType(entityType As TipoEntidad) As String
        Select Case entityType
            Case TipoEntidad.Capa
                Return CapaDialog.T("Title")
            Case TipoEntidad.Linea
                Return TranslateDrawView("Entity.Lines")
            Case TipoEntidad.Superficie
                Return TranslateDrawView("Entity.Surfaces")
            Case TipoEntidad.Nota
                Return NoteDialog.T("Title")
            Case TipoEntidad.Punto
                Return TranslateDrawView("Entity.Points")
            Case TipoEntidad.Triangulo
                Return TranslateDrawView("Entity.Triangles")
            Case TipoEntidad.Bloque
                Return TranslateDrawView("Entity.Blocks")
            Case TipoEntidad.Sondeo
                Return TranslateDrawView("Entity.Drillholes")
            Case TipoEntidad.Imagen
                Return TranslateDrawView("Entity.Rasters")
            Case Else
                Return entityType.ToString()
        End Select
    End Function

    ''' <summary>
    ''' Copiar todos los nodos seleccionados al portapapeles interno RecMin.
    ''' Se permiten múltiples grupos del mismo tipo.
    ''' También se copian los descendientes disponibles (p.ej. puntos/triángulos).
    ''' </summary>
    Private Sub CtxCopiar_Click(sender As Object, e As RoutedEventArgs)

        ' Each selected node becomes a type and group reference; Distinct relies on EntityRef
        ' equality to merge nodes of the same group.
        If _proyecto Is Nothing Then Exit Sub

        ' --- Validación de selección ---
        Dim refs = SelectedNodes _
        .Select(Function(n) New EntityRef With {.Tipo = n.Tipo, .GroupIndex = n.GroupIndex _
        }).Distinct().ToList()

        If refs.Count = 0 Then Exit Sub

        ' Any exception from the copy is shown in a message box with a localized title instead of
        ' propagating to the caller.
        Try
            ' --- Nueva llamada al algoritmo ---
            RecMinImporter.CopiarSeleccionAlPortapapeles(_proyecto, refs)

        Catch ex As Exception
            ' Manejo de error sin crash
            MessageBox.Show(ex.Message, TranslateDrawView("Error.Title"))
        End Try

    End Sub

    ''' <summary>
    ''' Convierte la tolerancia "snapPx" (en píxeles de pantalla) a coordenadas del mundo
    ''' teniendo en cuenta el zoom actual.
    ''' </summary>
    Public Function PixelToleranceToWorld(vista As ViewState, snapPx As Double) As Double

        ' Divides by the zoom factor: 8 px at zoom 4 gives 2 world units; a zoom of 0 yields
        ' Infinity, or NaN when snapPx is also 0.
        Return snapPx / vista.Zoom

    End Function

    ''' <summary>
    ''' Derives the slider range from the larger of the cutoff span and twice the ten-metre scale
    ''' value, then takes steps of roughly 1/500 and 1/50 of that range.
    ''' </summary>
    Private Shared Function CalculateAssayScaleSliderParameters(settings As SondeoAssayDisplaySettings) As AssayScaleSliderParameters

        Dim scaleAt10m = Math.Abs(settings.ScaleValueForTenMetres)
        Dim numericSpan = Math.Abs(settings.UpperCutoff - settings.SubtractValue)
        ' A NaN or infinite span is replaced by 0, so the scale term alone decides the range.
        If Double.IsNaN(numericSpan) OrElse Double.IsInfinity(numericSpan) Then
            numericSpan = 0.0
        End If

        ' Example: ScaleValueForTenMetres 20, UpperCutoff 100, SubtractValue 0 gives a span of 100
        ' against 40, so domainMax is 100.
        Dim domainMax = Math.Max(numericSpan, scaleAt10m * 2.0)
        ' When both terms are 0, a range of 1.0 is used so the step calculations get a positive
        ' input.
        If domainMax <= 0.0 Then
            domainMax = 1.0
        End If

        Dim minimum = CalculateNiceStep(domainMax / 500.0)
        Dim largeStep = CalculateNiceStep(domainMax / 50.0)
        ' Keeps the large step strictly above the minimum, falling back to ten times the minimum.
        If largeStep <= minimum Then
            largeStep = minimum * 10.0
        End If

        ' Rounds the maximum up to a whole number of large steps; 103 with a step of 5 becomes
        ' 105.
        domainMax = Math.Ceiling(domainMax / largeStep) * largeStep

        ' The slider moves by largeStep, page jumps are five large steps, and the mouse wheel
        ' moves by the minimum.
        Return New AssayScaleSliderParameters With {
            .Minimum = minimum,
            .Maximum = domainMax,
            .SliderStep = largeStep,
            .LargeStep = largeStep * 5.0,
            .WheelStep = minimum
        }

    End Function

End Class
