' Saves a previewed node transfer into a borehole database and keeps the destination controls and
' their table sets in step. Saving validates the transfer and refuses a destination that differs
' from the one previewed. It then asks for confirmation and runs the database write and a batch
' reload off the UI thread. Finally it applies the reloaded batch to the project. The destination
' handlers reload the available table sets through the same LoadDestinationSets call.
Imports System.Windows
Imports System.Windows.Media
Imports GalvaRo.Boreholes
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Models
Imports RMFreeForms

Partial Public Class SondeoTableImportDialog
  Inherits ParameterWindow

  ' ------------------------------------------------------------------------------------------------------------------------
  Private Async Function SaveNodeDatabaseResult() As Task
    MelviLor.SondeoNodeDatabaseTransfer.Validate(_project, _nodeTransfer)
    Dim destination = ReadDatabaseDestination()
    ' The preview was built for one deposit and one pair of assay and lithology tables. If no
    ' preview exists, or any of those three names changed since, the save is refused so what is
    ' written matches what was shown.
    If _previewDatabaseSource Is Nothing OrElse
       destination.Deposit.Nombre <> _previewDatabaseSource.Deposit.Nombre OrElse
       destination.AssaysTable <> _previewDatabaseSource.AssaysTable OrElse
       destination.LithologyTable <> _previewDatabaseSource.LithologyTable Then
      Throw New ArgumentException("Changed")
    End If

    Dim request = MelviLor.SondeoDatabaseImportBridge.Request(
      _nodeTransfer.Result,
      _files,
      CBool(_databaseReplace.IsChecked),
      True,
      True,
      False)

    ' No is the default button, so anything except an explicit Yes cancels before any work or busy
    ' state starts.
    If MessageBox.Show(Me,
                       DT("ConfirmImport", destination.Deposit.Nombre,
                          destination.AssaysTable,
                          destination.LithologyTable,
                          request.Holes.Count,
                          DT(If(request.ReplaceIntervals, "ReplaceMode", "AppendMode"))),
                       NT("Menu"),
                       MessageBoxButton.YesNo,
                       MessageBoxImage.Question,
                       MessageBoxResult.No) <> MessageBoxResult.Yes Then
      Return
    End If

    ' The token is released in the Finally block, so the dialog leaves its busy state even when
    ' the save or the reload throws.
    Dim busyToken = BeginWork()
    Try
      Dim result = Await Task.Run(Function()
                                    Return SondeoDatabaseImportService.Save(destination,
                                                                                        request)
                                  End Function)
      ' The saved state is set right after the database write and before Attach, so a later
      ' failure in attaching or refreshing does not hide that the data was written.
      _nodeSaved = True
      _result = Nothing
      Dim savePersisted = False
      Dim savedToProject = False
      Try
        MelviLor.SondeoNodeDatabaseTransfer.Attach(_project, _nodeTransfer,
                                                     destination, result, False)
        savePersisted = True
        Dim batchSnapshot = Await Task.Run(Function() SondeoBatchService.Load(destination, result.HoleIds.Values))
        _project.ApplySondeoBatchDatabaseChanges(batchSnapshot)
        savedToProject = True
        _refresh?.Invoke()
        _status.Text = NT("Saved", destination.Deposit.Nombre)
      Catch ex As Exception
        ' When Attach succeeded but the batch reload or apply failed, the project is still flagged
        ' as modified and refreshed. A failure inside Attach itself skips this and only reports
        ' the message.
        If savePersisted AndAlso Not savedToProject Then
          _project.NotifyProyectoModificado()
          _refresh?.Invoke()
        End If
        _status.Text = DT("SavedRefreshFailed", ex.Message)
      End Try
    Finally
      EndWork(busyToken)
      UpdateButtons()
    End Try
  End Function

  Private Async Sub DatabaseDestination_Changed()
    _databasePanel.IsEnabled = _databaseDestination.IsChecked
    InvalidatePreview()
    ' The preview is invalidated even when the panel becomes disabled, but sets are reloaded only
    ' while it is enabled.
    If Not _databasePanel.IsEnabled Then Return
    Await LoadDestinationSets(Nothing)
  End Sub

  Private Async Sub SondeoTableImportDialog_SourceInitialized()
    If Not _databaseDestination.IsChecked.GetValueOrDefault() Then Return
    Await LoadDestinationSets(Nothing)
  End Sub

  Private Async Sub BtnCreateSet_Click()
    Dim destination As SondeoDataSourceContext
    Try
      destination = ReadDatabaseDestination()
    Catch
      ' When ReadDatabaseDestination throws, fall back to a context built from the selected
      ' deposit alone, or Nothing if no deposit is selected.
      destination = If(TryCast(_databaseDeposit.SelectedItem, DepositInfo) Is Nothing,
                       Nothing,
                       SondeoTableSetService.Context(CType(_databaseDeposit.SelectedItem, DepositInfo)))
    End Try
    Dim brush = TryCast(TryFindResource("AppBackgroundBrush"), SolidColorBrush)
    Dim created As SondeoTableSet = Nothing
    ' The flag is True only when the background brush resolves and its red channel is below 128,
    ' for example R = 30. A missing resource gives False.
    Using dialog As New SondeoTableSetsDialog(destination, brush IsNot Nothing AndAlso brush.Color.R < 128)
      dialog.ShowDialog(New DatabaseOwner(New Interop.WindowInteropHelper(Me).Handle))
      If Not dialog.Changed Then Return
      If dialog.SelectedSource?.Deposit IsNot Nothing Then
        ' The deposit is matched by name; with no match FirstOrDefault yields Nothing, which
        ' clears the selection.
        _databaseDeposit.SelectedItem = _databaseDeposit.Items.Cast(Of DepositInfo)().FirstOrDefault(Function(item) item.Nombre = dialog.SelectedSource.Deposit.Nombre)
      End If
      created = dialog.CreatedSet
    End Using
    ' Receives the set the dialog created, or Nothing when it created none.
    Await LoadDestinationSets(created)
  End Sub

  Private Async Sub BtnRefreshDatabase_Click()
    Await LoadDestinationSets(Nothing)
  End Sub

  Private Async Sub Database_OnChecked()
    Await LoadDestinationSets(Nothing)
  End Sub

End Class
