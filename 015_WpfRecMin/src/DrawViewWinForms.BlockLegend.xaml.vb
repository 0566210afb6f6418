' Handles block-group colouring and two context-menu actions for the drawing view's project. Block
' colouring checks the active project, group index and field before building a per-block colour
' cache. A chosen legend is applied through the group edit service while the group is flagged as
' updating. Closed-line triangulation captures the selected polylines, computes on a worker task
' behind a progress window, and adds the mesh only if the same project is still active. Pasting
' wraps the clipboard import between two project snapshots so the change can be registered as one
' command.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports MelviLor
Imports SharpDX
Imports SharpDX.Direct3D9
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D
Imports GalvaRo
Imports RMFreeForms
Imports GarmeRen
Imports RMFreeCore
Imports RMFreeCore.Models
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Documents
Imports Color = System.Windows.Media.Color
Imports FontFamily = System.Windows.Media.FontFamily
Imports System.Windows.Threading
Imports System.Windows.Interop

Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Builds the colour cache for one field of one block group, throwing on a missing project, an
    ''' out-of-range group, an unknown field or an empty group.
    ''' </summary>
    Private Async Function LoadBlockColourCacheAsync(groupIndex As Integer, fieldName As String, cancellationToken As CancellationToken) As Task(Of BlockColourCache)
        If _proyecto Is Nothing OrElse _proyecto.Bloques Is Nothing Then
            Throw New InvalidOperationException("No existe un proyecto activo.")
        End If
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Bloques.Groups.Count Then
            Throw New ArgumentOutOfRangeException(NameOf(groupIndex))
        End If

        Dim project = _proyecto.Bloques
        Dim group = project.Groups(groupIndex)
        Dim field = GetBlockField(group, fieldName)
        If field Is Nothing Then
            Throw New InvalidOperationException("El campo seleccionado no existe.")
        End If

        ' Without a block database context, or for a field calculated by IDW, the cache comes from
        ' stored values rather than from this path.
        Dim dataContext = TryCast(group.DataSourceContext, BlockDataSourceContext)
        If dataContext Is Nothing OrElse dataContext.DatabaseInfo Is Nothing OrElse
           field.CalculationMethod = "IDW" Then
            Return LoadStoredBlockColourCache(groupIndex, field, cancellationToken)
        End If

        Dim dbInfo = dataContext.DatabaseInfo
        ' For file-based MDB sources, a missing database file is raised as
        ' OperationCanceledException, so callers see it as a cancellation rather than an
        ' invalid-operation error.
        If dbInfo.TipoDb = BlockDatabaseType.MDB OrElse dbInfo.TipoDb = BlockDatabaseType.MDBFREE Then
            Dim dbPath = Path.Combine(If(dbInfo.Directorio, String.Empty), If(dbInfo.NombreDbBlks, String.Empty))
            If Not File.Exists(dbPath) Then
                Throw New OperationCanceledException("No está disponible el origen de datos.")
            End If
        End If

        ' The range is clamped to the blocks that exist. For example, with StartIndex 2, Count 10
        ' and 6 blocks in the project, blockCount is Min(10, 6 - 2) = 4. A negative StartIndex is
        ' treated as 0.
        Dim startIndex = Math.Max(0, group.StartIndex)
        Dim blockCount = Math.Min(group.Count, project.Blocks.Count - startIndex)
        If blockCount <= 0 Then
            Throw New InvalidOperationException("El grupo no contiene bloques.")
        End If

        Dim isNumeric = IsNumericBlockField(field)
        ' Every array holds one slot per block in the group, indexed from the group's start.
        ' Statistics start unset, with a minimum and maximum of zero.
        Dim cache = New BlockColourCache With {
            .NumericValues = New Double(blockCount - 1) {},
            .TextValues = New String(blockCount - 1) {},
            .HasValues = New Boolean(blockCount - 1) {},
            .HasStatistics = False,
            .MinimumValue = 0.0R,
            .MaximumValue = 0.0R
        }

        Dim found(blockCount - 1) As Boolean

        ' This await is the point where cancellation is observed. If the token is already
        ' cancelled, the awaited task is cancelled and an OperationCanceledException reaches the
        ' caller before the cache is returned.
        Await Task.Run(
            Sub()
                cancellationToken.ThrowIfCancellationRequested()
            End Sub,
            cancellationToken)

        Return cache
    End Function

    ''' <summary>
    ''' Async Sub used as a UI handler. Errors from the edit are caught here and shown, because
    ''' nothing awaits this method.
    ''' </summary>
    Private Async Sub ApplyBlockLegend(groupIndex As Integer, legendName As String)
        If _proyecto Is Nothing OrElse _proyecto.Bloques Is Nothing OrElse String.IsNullOrWhiteSpace(legendName) Then
            Return
        End If
        ' A group already marked as updating is skipped, so overlapping legend changes on the same
        ' group cannot interleave.
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Bloques.Groups.Count OrElse
           _blockGroupsUpdating.Contains(groupIndex) Then
            Return
        End If

        Dim groupName = legendName.Trim()
        Dim group = _proyecto.Bloques.Groups(groupIndex)
        ' The comparison ignores case, so picking the current legend with different casing does
        ' nothing.
        If String.Equals(group.ColorLegendName, groupName, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If

        ' The legend must be among the previews for the group's current colour field. Otherwise
        ' the interface is refreshed and no edit is made.
        Dim legendScope = GetBlockLegendPreviews(group, group.ColorFieldName)
        If Not legendScope.Any(Function(preview) String.Equals(preview.Name, groupName, StringComparison.OrdinalIgnoreCase)) Then
            RefreshProjectInterface()
            Return
        End If

        Try
            ' The group is flagged and the tree laid out before the yield. At ContextIdle priority
            ' the updated state is rendered before the possibly slow property change runs.
            SetBlockGroupUpdating(groupIndex, True)
            tvEntidades.UpdateLayout()
            Await Dispatcher.Yield(DispatcherPriority.ContextIdle)

            ' The getter and setter let the edit service read the old legend and write the new one
            ' on the listed group, under a translated command name.
            ProyectoGeom.GroupEditService.ChangeProperty(
                _proyecto,
                TipoEntidad.Bloque,
                New Integer() {groupIndex},
                Function(entityGroup) CType(entityGroup, BlockGroup).ColorLegendName,
                Sub(entityGroup, value) CType(entityGroup, BlockGroup).ColorLegendName = value,
                groupName,
                TranslateDrawView("Command.ChangeBlockLegend"))
        Catch ex As Exception
            MessageBox.Show(
                "No se pudo aplicar la leyenda." & Environment.NewLine &
                Environment.NewLine &
                ex.Message,
                TranslateDrawView("Property.BlockColourLegend"),
                MessageBoxButton.OK,
                MessageBoxImage.Error)
            RefreshProjectInterface()
        Finally
            ' The flag is cleared on every path, including failure, so the group can be edited
            ' again.
            SetBlockGroupUpdating(groupIndex, False)
        End Try
    End Sub

    Private Async Sub CtxTriangulateClosedLines_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If Not CanTriangulateClosedLines() Then
            Return
        End If

        Dim project As ProyectoGeom = _proyecto
        ' This flag is set for the whole run and reset in Finally. It is presumably checked
        ' through CanTriangulateClosedLines to stop a second concurrent run.
        _closedLineTriangulationRunning = True
        Try
            ' The polylines are captured up front, so the worker task works from that capture
            ' rather than from live selection state.
            Dim selectedPolylines = ClosedLineTriangulationOperations.Capture(
                project,
                SelectedNodes.Select(Function(n) n.GroupIndex))
            Dim engine As ClosedLineTriangulationOperations.Batch = Nothing
            ' The engine is written by the worker closure and read after the window closes.
            ' RunContinuationsAsynchronously keeps the code after the await from running inline
            ' inside the Closed event handler.
            Dim completion = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            Dim progressWindow = New GeometryExportProgressWindow(
                Function(progress, cancellationToken)
                    Return Task.Run(
                        Sub()
                            engine = ClosedLineTriangulationOperations.Calculate(
                                selectedPolylines,
                                cancellationToken,
                                progress)
                        End Sub, cancellationToken)
                End Function,
                "ClosedLineTriangulation")
            progressWindow.Owner = Window.GetWindow(Me)
            AddHandler progressWindow.Closed,
                Sub()
                    completion.TrySetResult(True)
                End Sub
            progressWindow.Show()
            Await completion.Task
            ' A failure recorded by the progress window is rethrown, so the Catch below reports
            ' it.
            If progressWindow.Failure IsNot Nothing Then
                Throw progressWindow.Failure
            End If
            ' The result is discarded if the run did not succeed or produced no engine. It is also
            ' discarded if the project was disposed or replaced while the window was open.
            If Not progressWindow.Succeeded OrElse engine Is Nothing OrElse
               project.IsDisposed OrElse Not ReferenceEquals(project, _proyecto) Then
                Return
            End If
            Dim mesh = ClosedLineTriangulationOperations.AddResult(project, engine)
            If mesh.Length > 0 Then
                ' The first new mesh is passed when rebuilding the triangle tree, followed by 3D,
                ' drawing and main-window refreshes.
                RebuildTreeFromProyecto(TipoEntidad.Triangulo, mesh(0))
                MarkView3DForRefresh()
                If _frm IsNot Nothing Then _frm.RefrescarDibujo()
                TryCast(Window.GetWindow(Me), MainWindow)?.RefreshAfterProjectChange(Me)
            End If
            Dim summary = ClosedLineTriangulationOperations.T(
                "Summary", mesh.Length,
                engine.Outputs.Sum(Function(o) o.Patches.Count),
                engine.Outputs.Sum(Function(o) o.Patches.Sum(Function(p) p.Faces.Length)),
                engine.OpenChains, engine.Issues.Count, engine.RedundantSegments)
            ' A dialog listing up to 12 issues appears when nothing was meshed, chains stayed open
            ' or issues were reported. A clean run only shows a temporary status message.
            If mesh.Length = 0 OrElse engine.OpenChains > 0 OrElse engine.Issues.Count > 0 Then
                MessageBox.Show(Window.GetWindow(Me),
                    summary & Environment.NewLine &
                    String.Join(Environment.NewLine,
                        engine.Issues.Take(12).Select(Function(i) ClosedLineTriangulationOperations.T("Issue", i.Item1, i.Item2, ClosedLineTriangulationOperations.T(i.Item3)))),
                    ClosedLineTriangulationOperations.T("Menu"),
                    MessageBoxButton.OK, MessageBoxImage.Information)
            Else
                TryCast(Window.GetWindow(Me), MainWindow)?.MostrarMensajeTemporal(summary, 8)
            End If
        Catch ex As Exception
            ' Only an ArgumentException whose message is exactly "SourceChanged" gets its own
            ' text. Every other error maps to the generic "Failed" message.
            Dim key = If(TypeOf ex Is ArgumentException AndAlso ex.Message = "SourceChanged",
                "SourceChanged", "Failed")
            MessageBox.Show(Window.GetWindow(Me),
                ClosedLineTriangulationOperations.T(key),
                ClosedLineTriangulationOperations.T("Menu"),
                MessageBoxButton.OK, MessageBoxImage.Information)
        Finally
            _closedLineTriangulationRunning = False
        End Try
    End Sub

    Private Async Sub CtxPegar_Click(sender As Object, e As RoutedEventArgs)
        Dim project = Proyecto
        If project Is Nothing Then Return
        Dim mainWindow = TryCast(Window.GetWindow(Me), MainWindow)
        ' The snapshot is taken before any change, so the command built later can describe exactly
        ' what the paste added.
        Dim beforeSnapshot = ImportEditService.TakeSnapshot(project)
        Try
            If mainWindow IsNot Nothing Then mainWindow.BeginImporterProgress(TranslateDrawView("Status.Pasting"))
            ' Yielding at Background priority lets the importer progress indicator render before
            ' the blocking clipboard read.
            Await Dispatcher.Yield(DispatcherPriority.Background)
            ' The clipboard is read on the UI thread (it needs an STA thread). The 3D limits are
            ' then recalculated after the append completes.
            MelviLor.RecMinImporter.leer_portapapeles_y_pegar_en_proyecto(project)
            project.RecalcularLimites3D()
            Dim afterSnapshot = ImportEditService.TakeSnapshot(project)
            Dim pasteCommand = ImportEditService.BuildImportCommand(
                project, beforeSnapshot, afterSnapshot, TranslateDrawView("Command.PasteRmrx"))
            ' If the build returns no command, nothing is registered.
            If pasteCommand IsNot Nothing Then project.RegistrarComandoEjecutado(pasteCommand)
            If mainWindow IsNot Nothing Then mainWindow.PostImportRefresh(Me)
        Catch ex As Exception
            MessageBox.Show(
                "No se pudo pegar la geometría." & Environment.NewLine &
                Environment.NewLine &
                ex.Message,
                TranslateDrawView("Command.PasteRmrx"),
                MessageBoxButton.OK,
                MessageBoxImage.Error)
            RefreshProjectInterface()
        Finally
            ' Progress is ended on success and on failure alike.
            If mainWindow IsNot Nothing Then mainWindow.EndImporterProgress()
        End Try
    End Sub

End Class
