' Handles three actions of the drawing view: opening the SondeoTableImportDialog for one selected
' Sondeo group when its data source is not reachable as an external database, generating boundary
' lines from a selected group, and switching the field that colours a block group. After each
' await, the async handlers re-check that _proyecto is still the same undisposed project, and drop
' the result otherwise. Colour changes go through ApplyBlockColourSelectionAsync, which keeps one
' CancellationTokenSource per group index in _blockFieldReloadTokens so a newer reload cancels an
' older one. The command registered after a change holds a delegate back into that same method.
Imports System.Linq
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports MelviLor
Imports GalvaRo.Slices
Imports GalvaRo.Surfaces
Imports RMFreeCore.Models
Imports GarmeRen

Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl

    Private Async Sub CtxSaveSondeoNodeDatabase_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim nodes = SelectedNodes.ToArray()

        ' The action applies only when exactly one node is selected and it is of type Sondeo; any
        ' other selection returns silently.
        If nodes.Length <> 1 OrElse nodes(0).Tipo <> TipoEntidad.Sondeo Then Return

        Dim proyecto = _proyecto
        If proyecto Is Nothing OrElse proyecto.IsDisposed OrElse
           nodes(0).GroupIndex < 0 OrElse nodes(0).GroupIndex >= proyecto.Sondeos.Groups.Count Then
            Return
        End If

        Dim dataSourceContext = TryCast(
            _proyecto.Sondeos.Groups(nodes(0).GroupIndex).DataSourceContext, SondeoDataSourceContext)
        ' When the context is not a SondeoDataSourceContext, AndAlso skips CheckAsync,
        ' hasExternalDatabase is False and the dialog path proceeds.
        Dim hasExternalDatabase =
            dataSourceContext IsNot Nothing AndAlso
            Await RMFreeCore.Data.Factory.SondeoSourceAvailability.CheckAsync(dataSourceContext, True)

        ' Se conserva la base vinculada mediante un guardado normal del proyecto.
        If hasExternalDatabase Then Return

        ' The availability check awaited, so the project or selection may have changed meanwhile;
        ' the snapshot taken before the await must still match element by element.
        If _proyecto IsNot proyecto OrElse proyecto.IsDisposed OrElse
           Not SelectedNodes.SequenceEqual(nodes) Then Return

        Try
            ' RefreshProjectInterface is handed to the dialog as a callback, so the dialog can
            ' refresh this view itself.
            Dim ventana = SondeoTableImportDialog.ForNode(proyecto, nodes(0).GroupIndex, AddressOf RefreshProjectInterface)
            ventana.Owner = Window.GetWindow(Me)

            ' Copies the two theme brushes into the dialog; FindResource throws on a missing key,
            ' which the Catch below turns into a message box.
            For Each resourceKey In {"AppBackgroundBrush", "AppForegroundBrush"}
                ventana.Resources(resourceKey) = FindResource(resourceKey)
            Next

            ventana.ShowDialog()
        Catch ex As Exception
            ' Failures are shown rather than rethrown, because an Async Sub has no caller that
            ' could observe the exception.
            Dim message = SondeoTableImportDialog.NT(ex.Message)
            MessageBox.Show(Window.GetWindow(Me), message, SondeoTableImportDialog.NT("Menu"),
                            MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

    Private Async Sub CtxSurfaceBoundary_Click(sender As Object, e As RoutedEventArgs)

        e.Handled = True
        If Not CanGenerateSelectedBoundary() Then Return

        Dim node As NodeVM = SelectedNodes.Single()
        Dim proyecto = _proyecto
        Dim source As EntityRef = New EntityRef() With {.Tipo = node.Tipo, .GroupIndex = node.GroupIndex}
        ' Surface groups take a separate path (the trials dialog) with no progress window.
        If source.Tipo = TipoEntidad.Superficie Then
            ' Returns straight after the trials dialog, so none of the busy state, cursor or
            ' progress window below is touched.
            ShowSurfaceBoundaryTrials(proyecto, source)
            Return
        End If

        ' The group reference and GeometryRevision are captured before the worker starts, so the
        ' result can be checked against them afterwards.
        Dim sourceGroup = proyecto.GetGroup(source.Tipo, source.GroupIndex)
        Dim revision = proyecto.GeometryRevision
        Dim ownerWindow = TryCast(Window.GetWindow(Me), MainWindow)

        ' Set for the whole run and cleared in Finally whatever the outcome, including the early
        ' returns inside Try.
        _boundaryRunning = True
        Dim previousCursor = Me.Cursor
        Me.Cursor = Cursors.Wait
        Dim progressWindow As New SurfaceBoundaryProgressWindow() With {.Owner = Window.GetWindow(Me)}
        For Each resourceKey In {"AppBackgroundBrush", "AppForegroundBrush"}
            progressWindow.Resources(resourceKey) = FindResource(resourceKey)
        Next

        ' Progress(Of T) created on the UI thread posts each Report back to that thread, so the
        ' worker's updates reach progressWindow.Report on the dispatcher.
        Dim progress As New Progress(Of BoundaryProgress)(
            AddressOf progressWindow.Report)
        progressWindow.Show()

        Try
            ' Yielding at Background priority lets the progress window render before the capture
            ' starts; a cancel pressed in that gap is caught by the next line.
            Await Dispatcher.Yield(DispatcherPriority.Background)
            progressWindow.Token.ThrowIfCancellationRequested()
            Dim boundaries = Await Task.Run(
                Function() SurfaceBoundaryOperations.Capture(proyecto, source,
                                                             progressWindow.Token, progress),
                progressWindow.Token)
            progressWindow.Token.ThrowIfCancellationRequested()

            ' A closed or replaced project ends the run with no message; Finally still closes the
            ' window and restores the cursor.
            If proyecto.IsDisposed OrElse
               Not ReferenceEquals(proyecto, _proyecto) Then
                Return
            End If

            ' If the revision moved, the slot holds a different group object, or envelopes are no
            ' longer available, the captured result is stale; throwing "SourceChanged" routes it
            ' to the keyed message below.
            If proyecto.GeometryRevision <> revision OrElse
               Not ReferenceEquals(sourceGroup, proyecto.GetGroup(source.Tipo, source.GroupIndex)) OrElse
               Not SurfaceEnvelopeOperations.Available(proyecto, source) Then
                Throw New ArgumentException("SourceChanged")
            End If

            progressWindow.Report(New BoundaryProgress("Adding", 0, 0, 0.0, 0.0))
            Dim indices = SurfaceBoundaryOperations.AddResult(
                proyecto, source, boundaries,
                BoundaryText("Name", sourceGroup.Name),
                BoundaryText("Menu"), False)
            ' The tree is rebuilt around the first index returned by AddResult.
            RebuildTreeFromProyecto(TipoEntidad.Linea, indices(0))
            MarkView3DForRefresh()
            _frm?.RefrescarDibujo()
            If ownerWindow IsNot Nothing Then ownerWindow.RefreshAfterProjectChange(Me)
            If ownerWindow IsNot Nothing Then
                ' The adaptive wording is used only when the progress window recorded a
                ' MaximumEdge above zero.
                ownerWindow.MostrarMensajeTemporal(
                    If(progressWindow.MaximumEdge > 0,
                       BoundaryText("FinishedAdaptive", indices.Count,
                                    progressWindow.MaximumEdge),
                       BoundaryText("Finished", indices.Count)), 12)
            End If
        Catch canceled As OperationCanceledException
            If ownerWindow IsNot Nothing Then ownerWindow.MostrarMensajeTemporal(BoundaryText("Canceled"), 6)
        Catch ex As Exception
            ' Only ArgumentException messages that match a known key are shown as they are. For
            ' example, ArgumentException("NoBoundary") shows BoundaryText("NoBoundary"), while
            ' ArgumentException("x") or any other exception type shows "Failed".
            Dim key = If(TypeOf ex Is ArgumentException, ex.Message, "Failed")
            If Not {"EmptySource", "InvalidGeometry", "VerticalFaces",
                    "NonManifold", "NoBoundary", "SourceChanged"}.Contains(key) Then
                key = "Failed"
            End If
            MessageBox.Show(Window.GetWindow(Me), BoundaryText(key), BoundaryText("Menu"),
                            MessageBoxButton.OK, MessageBoxImage.Information)
        Finally
            progressWindow.Complete()
            Me.Cursor = previousCursor
            _boundaryRunning = False
        End Try
    End Sub

    Private Async Sub ApplyBlockColourField(groupIndex As Integer, fieldName As String)
        ' Returns without change for a missing project, a blank field, an index outside the group
        ' list, or a group already in _blockGroupsUpdating, so clicks during a running reload are
        ' ignored.
        If _proyecto Is Nothing OrElse _proyecto.Bloques Is Nothing OrElse
           String.IsNullOrWhiteSpace(fieldName) OrElse
           groupIndex < 0 OrElse groupIndex >= _proyecto.Bloques.Groups.Count OrElse
           _blockGroupsUpdating.Contains(groupIndex) Then Return

        Dim targetGroup = _proyecto.Bloques.Groups(groupIndex)
        If GetBlockField(targetGroup, fieldName) Is Nothing Then
            RefreshProjectInterface()
            Return
        End If
        ' Reselecting the current field, compared case-insensitively, is a no-op, so no command is
        ' recorded for it.
        If String.Equals(targetGroup.ColorFieldName, fieldName, StringComparison.OrdinalIgnoreCase) Then Return

        Dim legends = GetBlockLegendPreviews(targetGroup, fieldName)
        Dim legendName = targetGroup.ColorLegendName
        ' Keeps the current legend if the new field offers one of the same name, otherwise takes
        ' the first. For example, current "A" with legends "B","C" gives "B"; no legends gives an
        ' empty name.
        If Not legends.Any(Function(item) item.Name = legendName) Then
            legendName = If(legends.Count > 0, legends(0).Name, String.Empty)
        End If

        ' Captured before applying, because the apply overwrites the group's ColorFieldName and
        ' ColorLegendName.
        Dim previousSelection As New BlockColourSelection() With {
            .FieldName = targetGroup.ColorFieldName,
            .LegendName = targetGroup.ColorLegendName
        }
        Dim selection As New BlockColourSelection() With {
            .FieldName = fieldName,
            .LegendName = legendName
        }

        Try
            Await ApplyBlockColourSelectionAsync(groupIndex, selection, CancellationToken.None)
            ' The command is registered only after the apply has succeeded; a failure or
            ' cancellation records nothing.
            Dim command = New BlockColourFieldChangeCommand(
                previousSelection, selection,
                Function(value, token) ApplyBlockColourSelectionAsync(groupIndex, value, token),
                TranslateDrawView("Command.ChangeBlockColourField"))
            _proyecto.RegistrarComandoEjecutado(command)
        Catch canceled As OperationCanceledException
            RefreshProjectInterface()
        Catch ex As Exception
            MessageBox.Show(
                "No se pudo actualizar el campo de color." & Environment.NewLine &
                Environment.NewLine & ex.Message,
                TranslateDrawView("Property.BlockColourField"),
                MessageBoxButton.OK, MessageBoxImage.Error)
            RefreshProjectInterface()
        End Try
    End Sub

    Private Async Function ApplyBlockColourSelectionAsync(groupIndex As Integer,
                                                          selection As BlockColourSelection,
                                                          cancellationToken As CancellationToken) As Task
        ' Preconditions throw rather than return, so that callers such as the command delegate see
        ' the failure.
        If _proyecto Is Nothing OrElse _proyecto.Bloques Is Nothing Then
            Throw New InvalidOperationException("No existe un proyecto activo.")
        End If
        If groupIndex < 0 OrElse groupIndex >= _proyecto.Bloques.Groups.Count Then
            Throw New ArgumentOutOfRangeException(NameOf(groupIndex))
        End If

        Dim targetGroup = _proyecto.Bloques.Groups(groupIndex)
        If GetBlockField(targetGroup, selection.FieldName) Is Nothing Then
            Throw New InvalidOperationException("El campo seleccionado no existe.")
        End If

        ' Cancels any reload still running for this group. Linking to the caller's token lets
        ' either source cancel the new load.
        Dim previousToken As CancellationTokenSource = Nothing
        If _blockFieldReloadTokens.TryGetValue(groupIndex, previousToken) Then
            previousToken.Cancel()
        End If
        Dim reloadToken = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
        Dim proyecto = _proyecto
        _blockFieldReloadTokens(groupIndex) = reloadToken
        SetBlockGroupUpdating(groupIndex, True)

        Try
            ' Deja visible el marcador visual antes de iniciar la lectura.
            tvEntidades.UpdateLayout()
            ' Yielding at ContextIdle lets the layout and the updating marker render before the
            ' load begins.
            Await Dispatcher.Yield(DispatcherPriority.ContextIdle)

            Dim cache = Await LoadBlockColourCacheAsync(
                groupIndex, selection.FieldName, reloadToken.Token)
            reloadToken.Token.ThrowIfCancellationRequested()

            ' The project may have been closed or replaced during the load, which drops the result.
            If _proyecto IsNot proyecto OrElse proyecto.IsDisposed Then
                Throw New OperationCanceledException(reloadToken.Token)
            End If
            ' The group list may have shrunk while loading, so the index is checked again and the
            ' group is re-read from its slot.
            If groupIndex < 0 OrElse groupIndex >= _proyecto.Bloques.Groups.Count Then
                Throw New InvalidOperationException("El grupo de bloques ya no existe.")
            End If
            targetGroup = _proyecto.Bloques.Groups(groupIndex)
            ' The cache is applied first, then the selection and statistics are copied onto the
            ' group, and only then is it recoloured and the interface refreshed.
            ApplyBlockColourCache(groupIndex, cache)
            targetGroup.ColorFieldName = selection.FieldName
            targetGroup.ColorLegendName = selection.LegendName
            targetGroup.ColorFieldHasStatistics = cache.HasStatistics
            targetGroup.ColorFieldMinimum = cache.MinimumValue
            targetGroup.ColorFieldMaximum = cache.MaximumValue
            RecolourBlockGroup(groupIndex)
            RefreshProjectInterface()
        Finally
            Dim currentToken As CancellationTokenSource = Nothing
            ' Only the run whose token is still registered clears the entry and the updating flag;
            ' a superseded run leaves them to its successor. Every run disposes its own source.
            If _blockFieldReloadTokens.TryGetValue(groupIndex, currentToken) AndAlso
               ReferenceEquals(currentToken, reloadToken) Then
                _blockFieldReloadTokens.Remove(groupIndex)
                SetBlockGroupUpdating(groupIndex, False)
            End If
            reloadToken.Dispose()
        End Try
    End Function

End Class
