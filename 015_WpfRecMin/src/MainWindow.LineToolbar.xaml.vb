' Handles the main window's line toolbar buttons and its Minetrack toggle. LineToolbar_Click
' chooses an action from the clicked element's Name, hands the geometry work to
' LineToolbarOperations, then refreshes the active view and shows a timed status message. Only the
' vertical projection sets the shared _lineToolbarBusy flag. The outer Finally clears it, and
' UpdateLineToolbarAvailability runs after each change so the toolbar matches the flag.
' MinetrackButtonChanged starts or stops Minetrack from the toggle's checked state, unless
' _syncingMinetrack is set.
Imports System.Text.Json
Imports System.Windows
Imports MelviLor
Imports GalvaRo.Lines
Imports RMFreeCore
Imports RMFreeCore.Localization
Imports GarmeRen

Partial Public Class MainWindow
    Inherits Window

    Private Async Sub LineToolbar_Click(sender As Object, e As RoutedEventArgs)
        Dim tBtn = TryCast(sender, FrameworkElement)
        Dim view As DrawViewWinForms = GetActiveWinFormsView()
        Dim p As ProyectoGeom = view?.Proyecto

        ' This guard sits outside the Try, so a click during a running projection returns without
        ' clearing that projection's busy flag.
        If tBtn Is Nothing OrElse p Is Nothing OrElse _lineToolbarBusy Then Exit Sub

        Try
            Select Case tBtn.Name
                ' Both button names save line entities in the same way.
                Case "savelin", "savelinf"
                    SaveEntityFile(TipoEntidad.Linea, False)

                Case "borralin"
                    ' The view is refreshed only when DeleteAll returns True.
                    If LineToolbarOperations.DeleteAll(p, TranslateMainWindow("LineToolbar.DeleteCommand")) Then
                        PostImportRefresh(view)
                    End If

                Case "lincopy"
                    Dim selectedRefs = LineToolbarOperations.VisibleLines(p)
                    ' When no lines are visible, nothing is copied and a 5-second message explains
                    ' why. Exit Sub still passes through the outer Finally.
                    If selectedRefs.Count = 0 Then
                        MostrarMensajeTemporal(TranslateMainWindow("LineToolbar.NoVisible"), 5)
                        Exit Sub
                    End If
                    MelviLor.RecMinImporter.CopiarSeleccionAlPortapapeles(p, selectedRefs)
                    MostrarMensajeTemporal(TranslateMainWindow("Clipboard.CopyCompleted"), 4)

                Case "lindiv"
                    If Not LineToolbarOperations.CanDivide(p) Then Exit Sub
                    ' Single throws unless exactly one entity is selected, and that exception ends
                    ' in the outer Catch as an error box.
                    Dim targetGroupIndex As Integer = p.SelectedEntities.Single().GroupIndex
                    Dim divided = LineToolbarOperations.Divide(p, targetGroupIndex, TranslateMainWindow("LineToolbar.PartName"), TranslateMainWindow("LineToolbar.DivideCommand"))
                    PostImportRefresh(view)
                    MostrarMensajeTemporal(LocalizationService.T("MainWindow", "LineToolbar.Divided", divided.Count), 6)

                Case "linsubir"
                    If Not LineToolbarOperations.CanProject(p) Then Exit Sub
                    ' The selection must hold exactly one line, which gives the source group, and
                    ' exactly one non-line entity, which is the hole target.
                    Dim lineGroupIndex As Integer = p.SelectedEntities.Single(Function(r) r.Tipo = TipoEntidad.Linea).GroupIndex
                    Dim holeTarget As EntityRef = p.SelectedEntities.Single(Function(r) r.Tipo <> TipoEntidad.Linea)
                    Dim lineGroupName As String = p.Lineas.Groups(lineGroupIndex).Name
                    Dim holeGroupName As String = p.GetGroup(holeTarget.Tipo, holeTarget.GroupIndex).Name
                    Dim sourceSegments = LineToolbarOperations.SourceSegments(p, lineGroupIndex)
                    ' targetPolygon is called as a function inside Task.Run, so that call runs on
                    ' the worker thread.
                    Dim targetPolygon = LineToolbarOperations.CaptureProjectionTarget(p, holeTarget)
                    Dim changed As Boolean = False

                    ' The source and target are captured before the
                    ' asynchronous projection starts. If the active view or
                    ' project changes, we discard the result instead of
                    ' applying geometry to a project that is no longer on screen.
                    Dim changedHandler As ProyectoGeom.ProyectoModificadoEventHandler =
                        Sub()
                            ' Any ProyectoModificado raised while the projection runs marks the
                            ' result as stale.
                            changed = True
                        End Sub
                    ' The flag is set before the await, so clicks during the projection are
                    ' rejected by the guard at the top.
                    _lineToolbarBusy = True
                    UpdateLineToolbarAvailability()
                    AddHandler p.ProyectoModificado, changedHandler
                    Dim projection As LineProjectionResult
                    Try
                        MostrarMensajeTemporal(TranslateMainWindow("LineToolbar.Projecting"), 0)
                        projection = Await Task.Run(Function() GalvaRo.Lines.LineEditingAlgorithms.ProjectVertical(sourceSegments, targetPolygon()))
                    Finally
                        ' Removing the handler in Finally keeps it from staying attached to the
                        ' project if the projection throws.
                        RemoveHandler p.ProyectoModificado, changedHandler
                    End Try
                    ' Any one of three checks discards the result: the project was modified,
                    ' another view is active, or the view now holds a different project. For
                    ' example, switching views mid-projection fails the second check.
                    If changed OrElse Not ReferenceEquals(view, GetActiveWinFormsView()) OrElse Not ReferenceEquals(p, view.Proyecto) Then
                        MostrarMensajeTemporal(TranslateMainWindow("LineToolbar.Changed"), 6)
                        Exit Sub
                    End If
                    ' An empty projection adds nothing to the project.
                    If projection.Segments.Count = 0 Then
                        MostrarMensajeTemporal(TranslateMainWindow("LineToolbar.NoProjection"), 8)
                        Exit Sub
                    End If

                    Dim projectedName As String = LocalizationService.T("MainWindow", "LineToolbar.ProjectedName", lineGroupName, holeGroupName)

                    LineToolbarOperations.AddProjection(p, lineGroupIndex, projection, projectedName, TranslateMainWindow("LineToolbar.ProjectCommand"))
                    PostImportRefresh(view)
                    ' The "0.##" format keeps at most two decimals, so 12.3 shows as "12.3" and 3
                    ' as "3".
                    MostrarMensajeTemporal(LocalizationService.T("MainWindow", "LineToolbar.Projected", projection.Segments.Count, projection.UncoveredLength.ToString("0.##")), 8)
            End Select
        Catch ex As Exception
            ' An exception from any branch shows its message and resets the status to Ready.
            MessageBox.Show(ex.Message, TranslateMainWindow("Error.Title"))
            MostrarMensajeTemporal(TranslateMainWindow("Status.Ready"), 0)
        Finally
            _lineToolbarBusy = False
            UpdateLineToolbarAvailability()
        End Try
    End Sub

    Private Async Sub MinetrackButtonChanged(sender As Object, e As RoutedEventArgs)
        ' While _syncingMinetrack is set, changes to the toggle are ignored entirely.
        If _syncingMinetrack Then Exit Sub

        ' Unchecking stops Minetrack without needing an active project.
        If Not btnMinetrack.IsChecked Then
            StopMinetrack()
            Exit Sub
        End If

        Dim view As DrawViewWinForms = GetActiveWinFormsView()
        Dim p As ProyectoGeom = view?.Proyecto
        ' With no live project, for example a disposed one, the toolbar is resynced instead of
        ' starting Minetrack.
        If p Is Nothing OrElse p.IsDisposed Then
            SyncMinetrackToolbar()
            Exit Sub
        End If

        Await StartMinetrackAsync(p, False)
    End Sub

End Class
