' Moves the dialog's reviewed import into a database. It fills the sample and lithology
' destination lists for the chosen deposit, and writes the previewed request after checks and a
' user confirmation. It then folds the saved rows back into the open project. Service calls run on
' worker threads through Task.Run and resume on the UI thread to touch controls. A save needs a
' current preview: _previewDatabaseSource, _databaseRequest and _databaseReview must match the
' destination read at save time, and overlap repairs rebuild that preview after editing a file.
Imports System.Threading
Imports System.Windows
Imports MelviLor
Imports GalvaRo.Boreholes
Imports RMFreeCore.Commands
Imports RMFreeCore.Configuration
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Drawing
Imports RMFreeCore.Models
Imports GarmeRen

Partial Class SondeoTableImportDialog
  Inherits ParameterWindow

  ''' <summary>
  ''' Each call takes a new generation number. A load that finishes after a newer one has started
  ''' fails the generation compare, so it fills no list, reports no error and leaves
  ''' _loadingDestination alone.
  ''' </summary>
  Private Async Function LoadDestinationSets(Optional created As SondeoTableSet = Nothing) As Task
    Dim deposit = TryCast(_databaseDeposit.SelectedItem, DepositInfo)
    If deposit Is Nothing Then Return
    Dim samplesText = TryCast(_databaseSamples.SelectedItem, SondeoTableSet)?.DataTable
    Dim geologyText = TryCast(_databaseGeology.SelectedItem, SondeoTableSet)?.DataTable
    ' A set just created overrides the current selection of its kind so it is reselected after the
    ' reload; the initial database's table names are only the fallback.
    If created IsNot Nothing AndAlso created.Kind = SondeoTableSetKind.Samples Then samplesText = created.DataTable
    If created IsNot Nothing AndAlso created.Kind = SondeoTableSetKind.Lithology Then geologyText = created.DataTable
    samplesText = If(samplesText, _initialDatabase?.AssaysTable)
    geologyText = If(geologyText, _initialDatabase?.LithologyTable)
    Dim generation = Interlocked.Increment(_databaseGeneration)

    _loadingDestination = True
    UpdateButtons()
    _databaseStatus.Text = DT("Reading")
    ' Emptying the lists before the await keeps sets from the previous deposit from being picked
    ' while reading.
    _databaseSamples.ItemsSource = Nothing
    _databaseGeology.ItemsSource = Nothing
    Try
      ' In database-only mode the initial database is cloned instead of building a context from
      ' the deposit.
      Dim factory = If(_databaseOnly, _initialDatabase.Clone(), SondeoTableSetService.Context(deposit))
      Dim sets = Await Task.Run(Function() SondeoTableSetService.List(factory))
      If generation <> _databaseGeneration Then Return
      _databaseSamples.ItemsSource = sets.Where(Function(s) s.Kind = SondeoTableSetKind.Samples AndAlso s.Ready).ToList()
      _databaseGeology.ItemsSource = sets.Where(Function(s) s.Kind = SondeoTableSetKind.Lithology AndAlso s.Ready).ToList()
      ' The reload replaces the list objects, so selection is restored by DataTable name; when no
      ' name matches, the first ready set is chosen if any exist.
      _databaseSamples.SelectedItem = _databaseSamples.Items.Cast(Of SondeoTableSet)().FirstOrDefault(Function(s) s.DataTable = samplesText)
      _databaseGeology.SelectedItem = _databaseGeology.Items.Cast(Of SondeoTableSet)().FirstOrDefault(Function(s) s.DataTable = geologyText)
      If _databaseSamples.SelectedItem Is Nothing AndAlso _databaseSamples.Items.Count > 0 Then _databaseSamples.SelectedIndex = 0
      If _databaseGeology.SelectedItem Is Nothing AndAlso _databaseGeology.Items.Count > 0 Then _databaseGeology.SelectedIndex = 0
      _databaseStatus.Text = DT("Scope", deposit.Nombre, sets.Count)
    Catch ex As Exception
      If generation = _databaseGeneration Then _databaseStatus.Text = DT("Failed", DT(ex.Message))
    Finally
      If generation = _databaseGeneration Then
        _loadingDestination = False
        InvalidatePreview()
        UpdateButtons()
      End If
    End Try
  End Function

  ''' <summary>
  ''' Node transfers take their own save path and skip every check below.
  ''' </summary>
  Private Async Function SaveDatabaseResult() As Task
    If _nodeTransfer IsNot Nothing Then
      Await SaveNodeDatabaseResult()
      Return
    End If
    Dim save = ReadDatabaseDestination()
    ' The preview must have been built against this same assays table, lithology table and deposit
    ' name, otherwise the save throws "Changed" rather than writing an outdated review.
    If _previewDatabaseSource Is Nothing OrElse save.AssaysTable <> _previewDatabaseSource.AssaysTable OrElse
       save.LithologyTable <> _previewDatabaseSource.LithologyTable OrElse save.Deposit.Nombre <> _previewDatabaseSource.Deposit.Nombre Then _
      Throw New ArgumentException("Changed")
    If Not _databaseOnly AndAlso Not _files.Any(Function(f) {SondeoImportKind.Assays, SondeoImportKind.Lithology, SondeoImportKind.Zones}.Contains(f.Kind)) Then _
      Throw New ArgumentException("EmptyDatabaseImport")
    Dim request = _databaseRequest
    ' One review row with Action "Blocked" is enough to stop the save.
    If request Is Nothing OrElse _databaseReview Is Nothing OrElse _databaseReview.Rows.Any(Function(r) r.Action = "Blocked") Then _
      Throw New ArgumentException("ImportPreviewBlocked")
    ' The mode text is UpsertMode in database-only mode, otherwise ReplaceMode or AppendMode by
    ' request.ReplaceIntervals; No is the default button.
    Dim confirm = MessageBox.Show(Me, DT("ConfirmImport", save.Deposit.Nombre, save.AssaysTable, save.LithologyTable,
      request.Holes.Count, DT(If(_databaseOnly, "UpsertMode", If(request.ReplaceIntervals, "ReplaceMode", "AppendMode")))),
      DT("SaveDatabase"), MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
    If confirm <> MessageBoxResult.Yes Then Return
    Dim token = BeginWork()
    Try
      Dim result = Await Task.Run(Function() SondeoDatabaseImportService.Save(save, request))
      ' DatabaseSaved is set as soon as the write succeeds, so a failure while refreshing below
      ' reports SavedRefreshFailed but does not undo the write.
      DatabaseSaved = True
      Try
        Dim snapshot = Await Task.Run(Function() SondeoBatchService.Load(save, result.HoleIds.Values))
        If _project IsNot Nothing AndAlso Not _databaseOnly Then
          ' The imported group gets a clone of the destination as its data source and is marked as
          ' requiring a configured deposit.
          ImportedIndex = SondeoTableImportOperations.Add(_project, _result, _settings, _files, T("Command"), Nothing)
          Dim grupo = _project.Sondeos.Groups(ImportedIndex)
          grupo.DataSourceContext = save.Clone()
          CType(grupo.DataSourceContext, SondeoDataSourceContext).RequireConfiguredDeposit = True
          For i = 0 To grupo.AssayFields.Count - 1
            Dim elementId As Integer = Nothing
            ' ElementIds is keyed by the assay field's position as an invariant-culture string:
            ' field 2 looks up "2", and an id of 17 gives SourceColumnName "elemento 17".
            If result.ElementIds.TryGetValue(i.ToString(Global.System.Globalization.CultureInfo.InvariantCulture), elementId) Then
              grupo.AssayFields(i).SourceElementId = elementId
              grupo.AssayFields(i).SourceColumnName = "elemento " & elementId.ToString(Global.System.Globalization.CultureInfo.InvariantCulture)
            End If
          Next
          For Each sondeo In _project.Sondeos.GetSondeosOfGroup(ImportedIndex)
            ' Each hole's project Id is replaced by the database id the save mapped from that old
            ' Id.
            sondeo.Id = result.HoleIds(sondeo.Id).ToString(Global.System.Globalization.CultureInfo.InvariantCulture)
          Next
          ProyectoGeom.RememberSondeoTableSource(grupo)
          _project.ApplySondeoBatchDatabaseChanges(snapshot)
          _refresh?.Invoke()
        End If
        If _databaseOnly AndAlso _project IsNot Nothing Then
          _project.ApplySondeoBatchDatabaseChanges(snapshot)
          _refresh?.Invoke()
        End If
        ' Clearing _result also makes overlap resolving return early until a new preview exists.
        _result = Nothing
        _status.Text = If(_databaseOnly, DT("UpsertSaved", result.HoleIds.Count, request.Holes.Sum(AddressOf CountInterval), result.Samples, result.Lithologies, result.Zones), DT("Imported", result.Samples, result.Lithologies, result.Zones))
        UpdateButtons()
      Catch ex As Exception
        _result = Nothing
        _status.Text = DT("SavedRefreshFailed", ex.Message)
        UpdateButtons()
      End Try
    Finally
      ' Runs whether or not the save throws, releasing the token from BeginWork.
      EndWork(token)
    End Try
  End Function

  Private Async Sub ResolveOverlapClick(sender As Object, e As RoutedEventArgs)
    e.Handled = True
    Dim row = TryCast(TryCast(sender, FrameworkElement)?.DataContext, IssuePreviewRow)
    ' Clicks are ignored while work is running (_cancelSource set) or when no preview result
    ' exists.
    If row Is Nothing OrElse _cancelSource IsNot Nothing OrElse _result Is Nothing Then Return
    Dim file = _files.First(Function(item) item.Kind = row.Issue.File)
    Try
      Dim window = New SondeoOverlapWindow(file, row.Issue) With {.Owner = Me}
      If Not window.ShowDialog() Then Return
      ' The repair edits the file in place, so the preview is rebuilt and its last tab is shown.
      SondeoIntervalRepair.Apply(file, row.Issue, window.Boundary)
      Await BuildPreview()
      _previewTabs.SelectedIndex = _previewTabs.Items.Count - 1
    Catch ex As OperationCanceledException
      _status.Text = T("Canceled")
    Catch ex As Exception
      ' The file may already be changed when an error occurs, so the preview is invalidated
      ' instead of kept.
      InvalidatePreview()
      _status.Text = T("Failed", ErrorText(ex.Message))
    End Try
  End Sub

End Class
