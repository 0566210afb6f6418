' Runs the tree context-menu commands of the drawing view that open modal tools over the current
' ProyectoGeom: along-line profiles, benched-surface selection, block database conversion, block
' CSV export, composites, ellipsoid editing and block interpolation. It also runs a panel that
' lists background calculations. Each command handler re-checks the tree selection with the
' matching predicate, then opens a dialog owned by the window that contains this control. After a
' change it rebuilds the tree and refreshes the 2D and 3D views, and it reports errors in a
' message box. The handlers share _proyecto, _frm and SelectedNodes, and several copy the theme
' brushes into each dialog before showing it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Threading
Imports QuavaRex.BlockReports
Imports QuavaRex.PitOptimization
Imports RMFreeCore
Imports RMFreeCore.Common
Imports RMFreeCore.IO
Imports RMFreeCore.IO.Xml
Imports RMFreeCore.Models
Imports GarmeRen
Imports MelviLor

Imports SWF = System.Windows.Forms
Imports WPF = System.Windows.Controls

Partial Public Class DrawViewWinForms
   Inherits WPF.UserControl

    ''' <summary>
    ''' True only while the along-line profiles handler is running. The Finally block clears it
    ''' after a normal end, an early Return or an exception.
    ''' </summary>
    Private _alongProfilesRunning As Boolean
    ''' <summary>
    ''' Form whose drawing is redrawn after a profile result is added. It can be Nothing, so it is
    ''' called through the null-conditional operator.
    ''' </summary>
    Private _frm As FrmDraw
    ''' <summary>
    ''' Current project. The along-line handler compares it by reference after its dialog closes, to
    ''' detect that the project was replaced while the dialog was open.
    ''' </summary>
    Private _proyecto As ProyectoGeom



   ''' <summary>
   ''' Captures the project, group index, line object and GeometryRevision before the modal dialog
   ''' opens, and adds the result only if all of them are unchanged afterwards. Example: the
   ''' revision is 7 when captured and reads 8 after the dialog closes, so "SourceChanged" is
   ''' thrown, the warning below is shown and nothing is added.
   ''' </summary>
   Private Sub CtxAlongLineProfiles_Click(sender As Object, e As RoutedEventArgs)
      e.Handled = True
      If Not CanGenerateAlongLineProfiles() Then Return
      Dim project = _proyecto
      Dim groupIndex = SelectedNodes.Single.GroupIndex
      Dim line = project.Lineas.Groups(groupIndex)
      Dim revision = project.GeometryRevision
      _alongProfilesRunning = True
      Try
         Dim snapshot = AlongLineProfileOperations.Capture(project, groupIndex)
         Dim dialog As New AlongLineProfilesDialog(snapshot, line.Name) With {.Owner = Window.GetWindow(Me)}
         ' A cancelled dialog, a disposed project or a replaced project ends the handler without a
         ' message. Finally still clears the running flag.
         If dialog.ShowDialog <> True OrElse project.IsDisposed OrElse
            Not ReferenceEquals(project, _proyecto) Then Return
         ' Thrown rather than returned so that the shared ArgumentException handler below shows
         ' the SourceChanged warning.
         If revision <> project.GeometryRevision OrElse
            Not ReferenceEquals(line, project.Lineas.Groups(groupIndex)) Then Throw New ArgumentException("SourceChanged")
         Dim index = AlongLineProfileOperations.AddResult(project, dialog.Result, line.Name,
                                                          AlongLineProfilesDialog.T("Title"))
         ' A negative index from AddResult means nothing was added, so the tree rebuild and every
         ' view refresh are skipped.
         If index < 0 Then
            Return
         End If

         ' Rebuilds the tree on the new line entry, then flags the 3D view, redraws the 2D form
         ' and lets the main window react to the project change.
         RebuildTreeFromProyecto(TipoEntidad.Linea, index)
         MarkView3DForRefresh()
         _frm?.RefrescarDibujo()
         TryCast(Window.GetWindow(Me), MainWindow)?.RefreshAfterProjectChange(Me)
      Catch ex As ArgumentException
         MessageBox.Show(Window.GetWindow(Me),
                         AlongLineProfilesDialog.T(If(ex.Message = "SourceChanged", "SourceChanged", "InvalidSource")),
                         AlongLineProfilesDialog.T("Title"), MessageBoxButton.OK, MessageBoxImage.Warning)
      Catch ex As Exception
         MessageBox.Show(Window.GetWindow(Me), AlongLineProfilesDialog.T("Failed"),
                         AlongLineProfilesDialog.T("Title"), MessageBoxButton.OK, MessageBoxImage.Error)
      Finally
         _alongProfilesRunning = False
      End Try
   End Sub

   ''' <summary>
   ''' Attaches the panel on Loaded and detaches it on Unloaded. Each timer tick rebuilds the panel,
   ''' so calling this twice would double every handler.
   ''' </summary>
   Private Sub InitializeCalculationTracking()
      AddHandler Loaded, AddressOf AttachCalculationPanel
      AddHandler Unloaded, AddressOf DetachCalculationPanel
      AddHandler _calculationTimer.Tick, Sub() UpdateCalculationPanel()
   End Sub

   ''' <summary>
   ''' Rebuilds the whole panel on each call: the title, a hint while any job runs, and one row per
   ''' job. The panel collapses when there are no jobs. The timer keeps ticking only while a job
   ''' runs, so the elapsed time and percentages update until every job ends.
   ''' </summary>
   Private Sub UpdateCalculationPanel()
      If _proyecto Is Nothing OrElse _proyecto.IsDisposed Then Return
      UpdatePitPanel()
      Dim jobs = BackgroundCalculation.Jobs(_proyecto)
      calculationTracking.Visibility = If(jobs.Length = 0, Visibility.Collapsed, Visibility.Visible)
      ' Clearing first discards the previous rows together with their buttons and click handlers,
      ' so no rows repeat.
      calculationRows.Children.Clear()
      If jobs.Length > 0 Then
         Dim title As New TextBlock With {.Text = BackgroundCalculation.T("Title"),
                                          .FontWeight = FontWeights.SemiBold,
                                          .Margin = New Thickness(0, 0, 0, 3)}
         title.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
         calculationRows.Children.Add(title)
         ' The hint appears only while at least one job is still running.
         If jobs.Any(Function(j) j.Running) Then
            Dim hint As New TextBlock With {.Text = BackgroundCalculation.T("Hint"),
                                            .TextWrapping = TextWrapping.Wrap,
                                            .Margin = New Thickness(0, 0, 0, 3)}
            hint.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
            calculationRows.Children.Add(hint)
         End If
      End If
      For Each job In jobs
         Dim row As New DockPanel With {.Margin = New Thickness(0, 3, 0, 3)}
         Dim actions As New StackPanel With {.Orientation = WPF.Orientation.Horizontal}
         Dim openButton As New WPF.Button With {.Content = BackgroundCalculation.T("Open"),
                                                .Margin = New Thickness(4, 0, 0, 0),
                                                .Padding = New Thickness(9, 3, 9, 3)}
         ' Each loop iteration captures its own job, so every button acts on the job of its own
         ' row.
         AddHandler openButton.Click, Sub() job.ShowWindow()
         Dim stopButton As New WPF.Button With {.Content = BackgroundCalculation.T(If(job.Running, "Cancel", "Dismiss")),
                                                .Margin = New Thickness(4, 0, 0, 0),
                                                .Padding = New Thickness(9, 3, 9, 3)}
         ' A running job is cancelled; a finished one is dismissed.
         AddHandler stopButton.Click, Sub() If job.Running Then job.Cancel() Else job.Dismiss()
         actions.Children.Add(openButton)
         actions.Children.Add(stopButton)
         ' Docks the buttons on the right. The details panel is added last, so it fills the
         ' remaining width.
         DockPanel.SetDock(actions, Dock.Right)
         row.Children.Add(actions)
         Dim details As New StackPanel
         ' The elapsed text appears only for running jobs. Example: a job started 3 min 10 s ago
         ' gives " · 00:03:10".
         Dim elapsed = If(job.Running, " · " & (DateTime.Now - job.Started.Value).ToString("hh\:mm\:ss"), "")
         ' Example: a running job with window title "Pit" at 42.6% reads "Pit · <translated
         ' outcome> · 43% · 00:03:10", because F0 rounds to a whole number. A finished job shows
         ' only the title and the outcome.
         Dim summary As New TextBlock With {.Text = $"{job.Window.Title} · {BackgroundCalculation.T(job.Outcome)}{If(job.Running, $" · {job.Percent:F0}%", "")}{elapsed}",
                                            .ToolTip = job.Detail,
                                            .TextWrapping = TextWrapping.Wrap}
         summary.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
         details.Children.Add(summary)
         ' The bar is hidden for finished jobs. When Indeterminate is set, the bar animates
         ' instead of showing Value.
         details.Children.Add(New WPF.ProgressBar With {.Maximum = 100, .Value = job.Percent,
                                                        .IsIndeterminate = job.Indeterminate, .Height = 5,
                                                        .Margin = New Thickness(0, 4, 12, 0),
                                                        .Visibility = If(job.Running, Visibility.Visible, Visibility.Collapsed)})
         row.Children.Add(details)
         calculationRows.Children.Add(row)
      Next
      ' Stops the refresh loop once no job is running; the last rebuild above already shows the
      ' final states.
      If jobs.Any(Function(j) j.Running) Then _calculationTimer.Start() Else _calculationTimer.Stop()
   End Sub

   ''' <summary>
   ''' Needs exactly one active Linea node and an open project. The work itself is handed to the
   ''' main window.
   ''' </summary>
   Private Sub CtxGenerateSupFromLin_Click(sender As Object, e As RoutedEventArgs)
      ' Iniciar el modo de selección de superficie para construcción de taludes
      e.Handled = True
      Dim selected = SelectedNodes.ToArray()
      If _proyecto Is Nothing OrElse selected.Length <> 1 OrElse selected(0).Tipo <> TipoEntidad.Linea OrElse
         Not selected(0).IsActive Then Return
      TryCast(Window.GetWindow(Me), MainWindow)?.StartBenchedSurfaceSelection()
   End Sub


   ''' <summary>
   ''' Acts only on a single Bloque node whose block report is available. It resolves the database
   ''' path, then opens the conversion dialog.
   ''' </summary>
   Private Sub CtxConvertBlockDatabase_Click(sender As Object, e As RoutedEventArgs)
      e.Handled = True
      Dim selected = SelectedNodes.ToArray()
      If selected.Length <> 1 OrElse selected(0).Tipo <> TipoEntidad.Bloque Then Return
      Dim index = selected(0).GroupIndex
      If Not BlockReportOperations.Available(_proyecto, index) Then Return
      Try
         Dim data = BlockDatabaseOperations.CaptureConversion(_proyecto, index)
         Dim context = data.Context
         Dim databasePath = context.DatabaseInfo.GeodataDb
         ' The database path is taken in this order: the context's GeodataDb, then the default
         ' deposit's Database if that is blank. Below, a deposits-file entry matching NombreProject
         ' (case-insensitive) replaces it, or else the default deposit resolved against that file.
         If String.IsNullOrWhiteSpace(databasePath) AndAlso _proyecto.DefaultDeposit IsNot Nothing Then _
            databasePath = _proyecto.DefaultDeposit.Database
         ' Any error while reading the deposits file is ignored, and databasePath keeps the value
         ' set above.
         Try
            Dim deposits = DepositsXmlReader.LoadDeposits(RecMinPaths.AppDataPath)
            Dim current = deposits.FirstOrDefault(Function(item) String.Equals(item.Nombre, context.DatabaseInfo.NombreProject,
                                                                                StringComparison.OrdinalIgnoreCase))
            If current Is Nothing AndAlso _proyecto.DefaultDeposit IsNot Nothing Then _
               current = _proyecto.DefaultDeposit.Resolve(deposits)
            If current IsNot Nothing Then databasePath = current.BdGeodata
         Catch ex As Exception
         End Try
         Dim dialog As New BlockDatabaseConversionDialog(context, data.Name, databasePath, data.Keys,
                                                         data.MemorySource) With {
            .Owner = Window.GetWindow(Me)}
         ' Copies the theme brushes into the dialog's own resources so that its lookups find them.
         ' FindResource throws if a key is missing in this control's scope.
         For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(key) = FindResource(key)
         Next
         dialog.ShowDialog()
      Catch ex As Exception
         ' The two known memory-source error keys are translated; any other message is shown
         ' unchanged.
         Dim message = If(ex.Message = "MemoryGeometry" OrElse ex.Message = "MemoryDuplicateKeys",
                          BlockDatabaseConversionDialog.T(ex.Message), ex.Message)
         MessageBox.Show(Window.GetWindow(Me), message, BlockDatabaseConversionDialog.T("Title"),
                         MessageBoxButton.OK, MessageBoxImage.Warning)
      End Try
   End Sub

    ''' <summary>
    ''' Turns the selected tree nodes into EntityRefs and applies the shared rule.
    ''' </summary>
    Public Function CanExportSelectedBlocks() As Boolean
        Return CanExportBlocks(_proyecto, SelectedNodes.Select(
                         Function(node) New EntityRef With {.Tipo = node.Tipo, .GroupIndex = node.GroupIndex}))
    End Function


   ''' <summary>
   ''' True only when there is a project, exactly one Bloque reference, and its index is within
   ''' Groups and not Deleted. Example: with 3 groups, index 3 fails the range check.
   ''' </summary>
   Public Shared Function CanExportBlocks(project As ProyectoGeom, references As IEnumerable(Of EntityRef)) As Boolean
      If project Is Nothing Then Return False
      Dim selected = references.ToArray()
      If selected.Length <> 1 OrElse selected(0).Tipo <> TipoEntidad.Bloque Then Return False
      Dim index = selected(0).GroupIndex
      Return index >= 0 AndAlso index < project.Bloques.Groups.Count AndAlso
             Not project.Bloques.Groups(index).Deleted
   End Function

   ''' <summary>
   ''' Suggests a file name based on the block group's name, then asks about overwriting before the
   ''' export window runs.
   ''' </summary>
   Private Sub CtxExportarBloquesCsv_Click(sender As Object, e As RoutedEventArgs)
      If Not CanExportSelectedBlocks() Then Return
      Dim node = SelectedNodes.Single
      Dim suggestion = _proyecto.Bloques.Groups(node.GroupIndex).Name
      ' Example on Windows: "Pit A/B:1" becomes "Pit A_B_1".
      For Each character In System.IO.Path.GetInvalidFileNameChars
         suggestion = suggestion.Replace(character, "_"c)
      Next
      Dim dialog As New Microsoft.Win32.SaveFileDialog With {
         .Title = BlockCsvExportWindow.T("Title"), .Filter = "CSV (*.csv)|*.csv", .DefaultExt = ".csv",
         .AddExtension = True, .OverwritePrompt = False, .FileName = suggestion & ".csv"}
      Dim owner = Window.GetWindow(Me)
      If Not dialog.ShowDialog(owner) Then Return
      Dim metadataPath = BlockCsvExporter.MetadataPath(dialog.FileName)
      ' Asks once if either the data file or the metadata file exists. Any answer other than Yes
      ' aborts the export.
      If (System.IO.File.Exists(dialog.FileName) OrElse System.IO.File.Exists(metadataPath)) AndAlso
         MessageBox.Show(owner, BlockCsvExportWindow.T("Overwrite", dialog.FileName, metadataPath),
                         BlockCsvExportWindow.T("Title"), MessageBoxButton.YesNo, MessageBoxImage.Question) <>
         MessageBoxResult.Yes Then Return
      Dim exportWindow As New BlockCsvExportWindow(_proyecto.Bloques, node.GroupIndex, dialog.FileName) With {.Owner = owner}
      For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
         exportWindow.Resources(key) = FindResource(key)
      Next
      exportWindow.ShowDialog()
      ' A failure takes precedence over a result. If the window sets neither, no message is shown.
      If exportWindow.Failure IsNot Nothing Then
         MessageBox.Show(owner, BlockCsvExportWindow.T("Failed", exportWindow.Failure.Message),
                         BlockCsvExportWindow.T("Title"), MessageBoxButton.OK, MessageBoxImage.Error)
      ElseIf exportWindow.Result IsNot Nothing Then
         Dim result = exportWindow.Result.Value
         MessageBox.Show(owner, BlockCsvExportWindow.T("Finished", result.BlockCount, result.DataPath,
                                                        result.MetadataPath),
                         BlockCsvExportWindow.T("Title"), MessageBoxButton.OK, MessageBoxImage.Information)
      End If
   End Sub

   ''' <summary>
   ''' True only for a single Sondeo node whose composites are available.
   ''' </summary>
   Private Function CanGenerateCompositeNodes(nodes As IEnumerable(Of NodeVM)) As Boolean
      Dim selected = nodes.ToArray
      Return selected.Length = 1 AndAlso selected(0).Tipo = TipoEntidad.Sondeo AndAlso
             BlockInterpolationOperations.CompositesAvailable(_proyecto, selected(0).GroupIndex)
   End Function

   ''' <summary>
   ''' Opens the interpolation dialog in composite mode: -1 in place of a block group index, no
   ''' ellipsoid, and True as the last argument. The callback refreshes the views after the dialog
   ''' changes the project.
   ''' </summary>
   Private Sub CtxGenerateComposites_Click(sender As Object, e As RoutedEventArgs)
      e.Handled = True
      Dim selected = SelectedNodes.ToArray()
      If Not CanGenerateCompositeNodes(selected) Then Return
      Try
         Dim dialog As New BlockInterpolationDialog(_proyecto, selected(0).GroupIndex,
                                                    -1,
                                                    Sub()
                                                       ' The tree is rebuilt on the Punto group only when
                                                       ' exactly one Punto entity is selected in the
                                                       ' project afterwards. The view refreshes run in
                                                       ' every case.
                                                       Dim affected = _proyecto.SelectedEntities.ToArray
                                                       If affected.Length = 1 AndAlso
                                                          affected(0).Tipo = TipoEntidad.Punto Then _
                                                          RebuildTreeFromProyecto(TipoEntidad.Punto, affected(0).GroupIndex)
                                                       RefreshProjectInterface()
                                                       Refresh2DAfterGeometryChange()
                                                       MarkView3DForRefresh()
                                                    End Sub, Nothing, Nothing, True) With {.Owner = Window.GetWindow(Me)}
         For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
            dialog.Resources(key) = FindResource(key)
         Next
         dialog.ShowDialog
      Catch ex As Exception
         ' Errors, including those from the dialog's constructor, appear as an information box
         ' with the raw message.
         MessageBox.Show(Window.GetWindow(Me), ex.Message, BlockInterpolationDialog.T("CompositeTitle"),
                         MessageBoxButton.OK, MessageBoxImage.Information)
      End Try
   End Sub

   ''' <summary>
   ''' Needs exactly one Triangulo node whose ellipsoid is available. Editing is handed to the main
   ''' window.
   ''' </summary>
   Private Sub CtxEditEllipsoid_Click(sender As Object, e As RoutedEventArgs)
      e.Handled = True
      If SelectedNodes.Count <> 1 Then Return
      Dim selected = SelectedNodes.Single
      If selected Is Nothing OrElse selected.Tipo <> TipoEntidad.Triangulo OrElse
         Not EllipsoidOperations.Available(_proyecto, selected.GroupIndex) Then Return
      TryCast(Window.GetWindow(Me), MainWindow)?.OpenEllipsoid(selected.GroupIndex)
   End Sub

    ''' <summary>
    ''' Accepts two nodes, or three nodes where exactly one is a Triangulo with an available
    ''' ellipsoid. Either way there must be exactly one Sondeo and one Bloque, which keeps the
    ''' Single calls from failing. Example: Sondeo + Bloque + a Triangulo without an ellipsoid gives
    ''' False.
    ''' </summary>
    Private Function CanInterpolateBlockNodes(nodes As IEnumerable(Of NodeVM)) As Boolean
        Dim selected = nodes.ToArray
        Return (selected.Length = 2 OrElse
                selected.Length = 3 AndAlso
                selected.Count(Function(n) n.Tipo = TipoEntidad.Triangulo AndAlso
                                           EllipsoidOperations.Available(_proyecto, n.GroupIndex)) = 1) AndAlso
                selected.Count(Function(n) n.Tipo = TipoEntidad.Sondeo) = 1 AndAlso
                selected.Count(Function(n) n.Tipo = TipoEntidad.Bloque) = 1 AndAlso
                BlockInterpolationOperations.Available(_proyecto, selected.Single(
                                                       Function(n) n.Tipo = TipoEntidad.Sondeo).GroupIndex,
                                                       selected.Single(Function(n) n.Tipo = TipoEntidad.Bloque).GroupIndex)
    End Function

    Private Sub CtxBlockInterpolation_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim selected = SelectedNodes.ToArray()
        If Not CanInterpolateBlockNodes(selected) Then Return
        Try
            ' The ellipsoid comes from the Triangulo group only for a three-node selection;
            ' otherwise Nothing is passed.
            Dim ellipsoid = If(selected.Length = 3,
                               _proyecto.Triangulos.Groups(selected.Single(
                                    Function(n) n.Tipo = TipoEntidad.Triangulo).GroupIndex).Ellipsoid, Nothing)
            Dim dialog As New BlockInterpolationDialog(_proyecto,
                                                       selected.Single(
                                                           Function(n) n.Tipo = TipoEntidad.Sondeo).GroupIndex,
                                                       selected.Single(Function(n) n.Tipo = TipoEntidad.Bloque).GroupIndex,
                                                       Sub()
                                                           ' The tree is rebuilt on the Bloque group only when
                                                           ' exactly one Bloque entity is selected afterwards.
                                                           ' The refreshes always run.
                                                           Dim affected = _proyecto.SelectedEntities.ToArray
                                                           If affected.Length = 1 AndAlso
                                                              affected(0).Tipo = TipoEntidad.Bloque Then _
                                                               RebuildTreeFromProyecto(TipoEntidad.Bloque, affected(0).GroupIndex)
                                                           RefreshProjectInterface()
                                                           Refresh2DAfterGeometryChange()
                                                           MarkView3DForRefresh()
                                                       End Sub, Nothing, ellipsoid, False) With {
                                                           .Owner = Window.GetWindow(Me)}
            For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
                dialog.Resources(key) = FindResource(key)
            Next
            dialog.ShowDialog
        Catch ex As Exception
            ' Errors are shown with the raw message under the interpolation title.
            MessageBox.Show(Window.GetWindow(Me), ex.Message, BlockInterpolationDialog.T("Title"),
                            MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

End Class
