' Builds the delegates and event handlers that MainWindow hands to drawing views, document tabs,
' menus, importers and triangulation jobs, each closing over the view, project or controls it was
' created for. Several of them check again, when they run, that the captured project is still the
' active one or still the one shown by the view, because they can run after the user has switched
' tabs or edited geometry. Handlers that may be called off the UI thread pass their work to the
' WPF dispatcher. The triangulation job does its heavy work on the thread pool, then validates the
' project, writes the result back and registers an undo command.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading
Imports MelviLor
Imports GalvaRo.Annotations
Imports RMFreeCore.Geometry.Triangulation
Imports RMFreeCore.Models
Imports GarmeRen

Partial Public Class MainWindow
    Inherits Window

#Region "Grupos y entidades"
    ''' <summary>
    ''' A non-negative index rebuilds the tree with that line group selected. A negative index such
    ''' as -1 rebuilds it with no entity type selected. The window refresh follows in both cases.
    ''' </summary>
    Private Function CreateBlocksGroupCallback(winView As DrawViewWinForms) As Action(Of Integer)
        Return Sub(index As Integer)
                   If index >= 0 Then
                       winView.RebuildTreeFromProyecto(TipoEntidad.Linea, index)
                   Else
                       winView.RebuildTreeFromProyecto(Nothing, -1)
                   End If
                   Me.RefreshAfterProjectChange(winView)
               End Sub
    End Function

    ''' <summary>
    ''' Passes the index through unchanged, with no check for negative values, unlike the blocks
    ''' callback.
    ''' </summary>
    Private Function CreatePolygonGroupCallback(winView As DrawViewWinForms) As Action(Of Integer)
        Return Sub(index As Integer)
                   winView.RebuildTreeFromProyecto(TipoEntidad.Linea, index)
                   Me.RefreshAfterProjectChange(winView)
               End Sub
    End Function

    Private Function CreatePolyLinesGroupCallback(winView As DrawViewWinForms) As Action(Of Integer)
        Return Sub(index As Integer)
                   winView.RebuildTreeFromProyecto(TipoEntidad.Linea, index)
                   Me.RefreshAfterProjectChange(winView)
               End Sub
    End Function

    ''' <summary>
    ''' Acts only while the view still holds the same project instance captured here. A late call
    ''' for a closed or replaced document is ignored, so the wrong tree is never rebuilt.
    ''' </summary>
    Private Function CreateImportedGroupCallback(winView As DrawViewWinForms, proyecto As ProyectoGeom) As Action(Of Integer)
        Return Sub(index As Integer)
                   If winView IsNot Nothing AndAlso ReferenceEquals(winView.Proyecto, proyecto) Then
                       winView.RebuildTreeFromProyecto(TipoEntidad.Linea, index)
                       Me.RefreshAfterProjectChange(winView)
                   End If
               End Sub
    End Function

    Private Function CreateNewEntityCallback(winView As DrawViewWinForms) As Action(Of TipoEntidad, Integer)
        Return Sub(tipo As TipoEntidad, groupIndex As Integer)
                   winView.IncorporarEntidadNueva(tipo, groupIndex)
               End Sub
    End Function

    ''' <summary>
    ''' Returns True for triangle groups whose toggled property differs from the new value, which
    ''' are the groups the toggle would change. Example: toggle "t3_fill" with value True and a
    ''' group whose FillEnabled is False gives True. Groups that are not triangle groups, deleted
    ''' groups and unknown toggle names give False. The index must be valid for groups.
    ''' </summary>
    Private Function CreateTriangleToggleFilter(groups As IList(Of IEntityGroup), toggle As ToggleButton, value As Boolean) As Func(Of Integer, Boolean)
        Return Function(index As Integer) As Boolean
                   Dim group As TriangleGroup = TryCast(groups(index), TriangleGroup)
                   If group Is Nothing OrElse group.Deleted Then
                       Return False
                   End If
                   Select Case toggle.Name
                       Case "t3_fill"
                           Return Not (group.FillEnabled = value)
                       Case "t3_edgecolor"
                           Return Not (group.EdgeSameAsFill = value)
                       Case Else
                           Return False
                   End Select
               End Function
    End Function
#End Region

#Region "Imports"
    Private Function CreateGeometryImport(proyecto As ProyectoGeom, fileName As String, csmfPath As String, layerNames As List(Of String)) As Action
        ' _interfaceSettings is read when the action runs, not when it is created, so a setting
        ' changed in between is picked up.
        Return Sub() Me.ImportGeometryFile(proyecto, fileName, csmfPath, Me._interfaceSettings.DefaultNonGeoreferencedPixelSize, layerNames)
    End Function

    Private Function CreatePostImportRefresh(view As DrawViewWinForms) As Action
        Return Sub() Me.PostImportRefresh(view)
    End Function

    Private Function ShowCapaDialog(dialog As CapaDialog) As Boolean
        Dim accepted As Boolean
        ' Invoke blocks the calling thread until the modal dialog closes, so a background import
        ' can wait for the user's choice.
        Me.Dispatcher.Invoke(Sub() accepted = CBool(dialog.ShowDialog()))
        Return accepted
    End Function
#End Region

#Region "Document tabs"
    ''' <summary>
    ''' May be called from any thread. On the UI thread the undo/redo state updates at once;
    ''' otherwise the update is queued. Both paths compare the active project when they actually
    ''' run, so a change to the undo stack of a background tab leaves the buttons of the visible tab
    ''' alone.
    ''' </summary>
    Private Function CreateUndoRedoRefresh(proyecto As ProyectoGeom) As Action
        Return Sub()
                   If Me.Dispatcher.CheckAccess() Then
                       If ReferenceEquals(Me.GetActiveProyecto(), proyecto) Then
                           Me.ActualizarEstadoUndoRedo()
                       End If
                   Else
                       Me.Dispatcher.BeginInvoke(Sub()
                                                     If ReferenceEquals(Me.GetActiveProyecto(), proyecto) Then
                                                         Me.ActualizarEstadoUndoRedo()
                                                     End If
                                                 End Sub)
                   End If
               End Sub
    End Function

    Private Function CreateDocumentKeyDownHandler(tabItem As TabItem) As System.Windows.Forms.KeyEventHandler
        Return Sub(sender As Object, e As System.Windows.Forms.KeyEventArgs)
                   ' Document shortcuts get the key first. Only plain F2 that no shortcut took
                   ' starts a rename. SuppressKeyPress keeps the WinForms control from also
                   ' receiving the key as a character.
                   If Not Me.HandleDocumentShortcut(e) AndAlso e.KeyCode = System.Windows.Forms.Keys.F2 AndAlso e.Modifiers = System.Windows.Forms.Keys.None Then
                       e.Handled = True
                       e.SuppressKeyPress = True
                       ' Deferred with BeginInvoke so the rename starts after the WinForms key
                       ' handling has returned.
                       Me.Dispatcher.BeginInvoke(New Action(Sub() Me.IniciarEdicionNombreProyecto(tabItem)))
                   End If
               End Sub
    End Function

    Private Function CreateDrawingRefresh(view As DrawViewWinForms) As Action
        ' Does nothing when the view has no form.
        Return Sub() view.Frm?.RefrescarDibujo()
    End Function

    Private Function CreateDocumentTabUpdate(proyecto As ProyectoGeom) As Action
        Return Sub() Me.UpdateDocumentTab(proyecto)
    End Function

    ''' <summary>
    ''' Wires in-place renaming and closing for one tab header.
    ''' </summary>
    Private Sub AttachTabHeaderEditing(tabItem As TabItem, textBlock As TextBlock, textBox As TextBox, closeButton As Button)
        AddHandler textBlock.MouseLeftButtonDown,
            Sub(sender As Object, e As MouseButtonEventArgs)
                If e.ClickCount = 2 Then
                    e.Handled = True
                    Me.IniciarEdicionNombreProyecto(tabItem)
                End If
            End Sub

        AddHandler textBox.KeyDown,
            Sub(sender As Object, e As KeyEventArgs)
                Select Case e.Key
                    ' Enter commits the new name and Escape passes False so it is not committed.
                    ' Focus then moves back to the tab.
                    Case Key.Enter, Key.Escape
                        e.Handled = True
                        Me.FinalizarEdicionNombreProyecto(tabItem, textBlock, textBox, e.Key = Key.Enter)
                        tabItem.Focus()
                End Select
            End Sub

        AddHandler textBox.LostKeyboardFocus,
            Sub(sender As Object, e As KeyboardFocusChangedEventArgs)
                ' Losing focus commits whatever was typed.
                Me.FinalizarEdicionNombreProyecto(tabItem, textBlock, textBox, True)
            End Sub

        AddHandler closeButton.Click,
            Sub(sender As Object, e As RoutedEventArgs)
                ' Marked handled so the click is not passed on to handlers further up.
                e.Handled = True
                Me.CerrarTab(tabItem)
            End Sub
    End Sub

    Private Function CreateDocumentWriter(isScene As Boolean, proyecto As ProyectoGeom, path As String,
                                          snapshot As ProjectDocumentSnapshot, cancellation As CancellationToken) As Action
        Return Sub()
                   ' Scenes are written from the live project. Other documents are written from
                   ' the snapshot passed in. Both writers get the cancellation token.
                   If isScene Then
                       ProjectDocumentFiles.WriteScene(proyecto, path, cancellation)
                   Else
                       snapshot.Write(path, cancellation)
                   End If
               End Sub
    End Function
#End Region

#Region "Clicks Buttons"


    Private Function CreateAcMeshSubMenuHandler(acMesh As MenuItem, acMeshBlockTopos As MenuItem,
                                                acMeshSurfSurf As MenuItem, acMeshTriangularize As MenuItem) As RoutedEventHandler
        Return Sub(sender As Object, e As RoutedEventArgs)
                   ' Filters on the source so that events bubbling up from nested submenus do not
                   ' recompute visibility. Visibility is recalculated each time, from the current
                   ' active project, which is Nothing when there is no active view.
                   If e.Source Is acMesh Then
                       acMeshBlockTopos.Visibility = If(MeshIntersectionDialog.CanOpen(Me.GetActiveWinFormsView()?.Proyecto),
                                                        Visibility.Visible,
                                                        Visibility.Collapsed)

                       acMeshSurfSurf.Visibility = If(MeshRemeshingDialog.AvailableChoices(Me.GetActiveWinFormsView()?.Proyecto).Count > 0,
                                                      Visibility.Visible,
                                                      Visibility.Collapsed)

                       ' Triangulate is shown exactly when surface-to-surface remeshing has
                       ' choices.
                       acMeshTriangularize.Visibility = acMeshSurfSurf.Visibility
                   End If
               End Sub
    End Function

    Private Function CreateTriangulationJob(proyecto As ProyectoGeom, groupIndex As Integer, surfaceGroup As SurfaceGroup,
                                            regularization As Double, densify As Double,
                                            view As DrawViewWinForms) As Func(Of CancellationToken, IProgress(Of TriangulationProgress), Task)
        ' Builds a constrained triangulation of one surface group and adds it to the project as a
        ' new triangle group with undo support. It throws ArgumentException with "EmptyResult" or
        ' "SourceChanged" to report failure.
        Return Async Function(cancellation As CancellationToken, progress As IProgress(Of TriangulationProgress)) As Task
                   progress.Report(New TriangulationProgress("Preparing", 0, 0))

                   ' Project state before the change, later diffed against the state afterwards to
                   ' build the undo command.
                   Dim before = ImportEditService.TakeSnapshot(proyecto)
                   ' Captured so that geometry edits made while the background work runs can be
                   ' detected.
                   Dim sourceRevision = proyecto.GeometryRevision
                   Dim result As TriangulationResult
                   Dim segments = ProyectoTriangulationSource.GetSegmentsFromSurfaceGroup(proyecto, groupIndex)

                   ' Fewer than three segments cannot bound a surface.
                   If segments.Count < 3 Then Throw New ArgumentException("EmptyResult")

                   Dim options As New TriangulationOptions With {
                           .Mode = TriangulationMode.SurfaceConstrained,
                           .GroupName = surfaceGroup.Name & If(regularization > 0.0, "_REGC", "_TRI")}
                   result = Await Task.Run(
                       Function()
                           cancellation.ThrowIfCancellationRequested()
                           Dim densified = segments
                           ' Densification spacing is half the regularization length when
                           ' regularizing, otherwise the densify value. Example: regularization
                           ' 2.0 gives 1.0; regularization 0 with densify 0.5 gives 0.5; both 0
                           ' skips densifying.
                           Dim densifyLength = If(regularization > 0.0, regularization * 0.5, densify)
                           If densifyLength > 0.0 Then
                               progress.Report(New TriangulationProgress("Densifying", 0, 0))
                               densified = ProyectoTriangulationSource.DensifySegments(densified, densifyLength)
                               cancellation.ThrowIfCancellationRequested()
                           End If
                           Dim triangulator As New PointCloudTriangulator
                           Dim triangulation = triangulator.TriangulateSurfaceConstrained(densified, options, cancellation, progress)
                           ' The regular pass runs only when the first pass produced triangles,
                           ' and it refines that result.
                           If regularization > 0.0 AndAlso triangulation.Triangles.Count > 0 Then
                               progress.Report(New TriangulationProgress("Regular", 0, 0))
                               triangulation = triangulator.TriangulateRegularConstrained(densified, triangulation, regularization)
                               cancellation.ThrowIfCancellationRequested()
                           End If
                           Return triangulation
                       End Function, cancellation)

                   cancellation.ThrowIfCancellationRequested()
                   ' After the await, the source must be unchanged: the project not disposed,
                   ' still shown by the view, at the same geometry revision, and with the same
                   ' undeleted group at the same index. Otherwise the result is discarded.
                   If proyecto.IsDisposed OrElse
                      Not ReferenceEquals(proyecto, view.Proyecto) OrElse
                      sourceRevision <> proyecto.GeometryRevision OrElse
                      Not ReferenceEquals(surfaceGroup, proyecto.Superficies.Groups(groupIndex)) OrElse
                      surfaceGroup.Deleted Then
                       Throw New ArgumentException("SourceChanged")
                   End If
                   If result Is Nothing OrElse result.Triangles.Count = 0 Then Throw New ArgumentException("EmptyResult")

                   progress.Report(New TriangulationProgress("Adding", 0, 0))
                   ' Yielding at Background priority lets pending dispatcher work run first, such
                   ' as showing the "Adding" report, before the write. Cancellation is checked
                   ' again afterwards.
                   Await System.Windows.Threading.Dispatcher.Yield(DispatcherPriority.Background)
                   cancellation.ThrowIfCancellationRequested()
                   ProyectoTriangulationWriter.AddTriangulationResult(proyecto, surfaceGroup.Name, result)
                   ' Assumes the writer appended the new group at the end of the triangle groups.
                   Dim newIndex = proyecto.Triangulos.Groups.Count - 1
                   Dim after = ImportEditService.TakeSnapshot(proyecto)
                   ' The command comes from the before/after diff. When the builder returns
                   ' Nothing, nothing is registered on the undo stack.
                   Dim command = ImportEditService.BuildAddedGroupsCommand(proyecto, before, after,
                                                                           Me.TranslateMainWindow(If(regularization > 0.0,
                                                                                                     "Command.TriangulateRegularConstrainedSurface",
                                                                                                     "Command.TriangulateConstrainedSurface")))
                   If command IsNot Nothing Then proyecto.RegistrarComandoEjecutado(command)
                   Me.PostTriangulationRefresh(view, newIndex)
                   ' Shows the vertex and triangle counts, with 12 passed as the duration
                   ' argument.
                   Me.MostrarMensajeTemporal(TriangulationStatusWindow.T(
                           "Finished", result.Vertices.Count, result.Triangles.Count), 12)
               End Function
    End Function

#End Region

#Region "View tab navigation"

    Private Function CreateZoomExtents3D(view As DrawViewWinForms) As Action
        ' Does nothing when the view has no 3D view.
        Return Sub() view.View3D?.VerTodo3D()
    End Function

    Private Function CreatePrintCapture(view As DrawViewWinForms) As Func(Of Integer, Integer, System.Drawing.Bitmap)
        Return Function(width As Integer, height As Integer) view.View3D.CapturePrintImage(width, height)
    End Function

    Private Function CreateCursorCoordinatesUpdate(x As Double, y As Double, z As Double, vista As TipoVista, showElevation As Boolean) As Action
        ' Coordinates are captured when the action is created, so it shows the position of that
        ' moment even if the label is updated later.
        Return Sub() Me.lblCoords.Text = CursorCoordinateReadout.Format(x, y, z, vista, showElevation, Nothing)
    End Function

#End Region

#Region "Dimensions"

    Private Function CreateDimensionHandler(modo As DimensionMode) As RoutedEventHandler
        ' Relaxed delegate: sender and event arguments are ignored and only the captured mode is
        ' used.
        Return Sub() Me.StartDimension(modo)
    End Function

#End Region

#Region "Import status"

    ''' <summary>
    ''' Procesa el progreso del importador (que está MUY desacoplado) y lo muestra en el
    ''' barras y campos de estado del MainWindow
    ''' </summary>
    Private Sub ReportImporterProgress(progress As ImportProgress)
        ' InvokeAsync leaves the importer thread free to continue. The flag is read on the UI
        ' thread when the update runs.
        Me.Dispatcher.InvokeAsync(
            Sub()
                If Me._showImporterProgress Then
                    Me.pbStatus.Visibility = Windows.Visibility.Visible
                    ' Percent is clamped to 0..100, so 130 shows as 100 and -5 as 0.
                    Me.pbStatus.Value = Math.Max(0, Math.Min(100, progress.Percent))
                    Me.lblStatus.Text = progress.Message
                End If

            End Sub)

    End Sub


    ''' <summary>
    ''' Unlike ReportImporterProgress, this always shows progress, whatever _showImporterProgress holds.
    ''' </summary>
    Private Sub ReportImporterProgressAlways(progress As ImportProgress)
        ' Same asynchronous update and clamping as ReportImporterProgress, with no flag check.
        Me.Dispatcher.InvokeAsync(
            Sub()
                Me.pbStatus.Visibility = Windows.Visibility.Visible
                Me.pbStatus.Value = Math.Max(0, Math.Min(100, progress.Percent))
                Me.lblStatus.Text = progress.Message
            End Sub)


    End Sub


#End Region

End Class
