' Runs the last steps of a borehole table import dialog. NextStep loads sources, moves to the
' mapping tab, or builds a preview. The preview commits grid edits, reads settings and asks the
' user to confirm how non-numeric values are treated. It then copies the source files with their
' corrections, optionally resolves references against a database destination, and builds the
' result on a worker thread. ImportResult saves that result to the database or adds it to the
' project, using the _result and _settings stored by the preview.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports MelviLor
Imports GalvaRo.Boreholes
Imports RMFreeCore.Configuration
Imports RMFreeCore.Data.Factory

Partial Public Class SondeoTableImportDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Builds source-parse and, when requested, database-insertion previews.
    ''' </summary>
    Private Async Function BuildPreview() As Task
        Dim settings As SondeoImportSettings
        ' Pending cell and row edits in each mapping grid, and in the element editor when present,
        ' are committed before settings are read; a failed commit throws, and NextStep reports it
        ' as a failure.
        For Each grid In If(_elementEditor Is Nothing,
                            _grids,
                            _grids.Concat({_elementEditor}))
            If (grid.CommitEdit(DataGridEditingUnit.Cell, True) AndAlso
                grid.CommitEdit(DataGridEditingUnit.Row, True)) Then Continue For
            Throw New ArgumentException("InvalidMapping")
        Next
        settings = ReadSettings()
        Dim numericInspection = SondeoAssayImport.Inspect(_files, CancellationToken.None)
        Dim databaseDestination As SondeoDataSourceContext
        UpdateValueSummary(numericInspection)
        ' The prompt appears only when non-numeric values exist and this key differs from the last
        ' confirmed one, so an unchanged repeat preview doesn't ask again.
        Dim treatmentKey = _valuesSummary.Text & ":" &
                           settings.BelowDetection.ToString() & ":" &
                           settings.NotAnalyzed.ToString() & ":" &
                           settings.OtherNonNumeric.ToString()
        If numericInspection.BelowDetection +
            numericInspection.NotAnalyzed +
            numericInspection.OtherText > 0 AndAlso
           treatmentKey <> _confirmedTreatment Then
            Dim message =
                _valuesSummary.Text & Environment.NewLine &
                Environment.NewLine &
                T("TreatmentReview",
                  T("Conversion" & settings.BelowDetection.ToString()),
                  T("Conversion" & settings.NotAnalyzed.ToString()),
                  T("Conversion" & settings.OtherNonNumeric.ToString()))
            ' The default button is No, and any answer but Yes returns without building a preview.
            If MessageBox.Show(
                Me, message, T("ValueTreatment"),
                MessageBoxButton.YesNo,
                MessageBoxImage.Question, MessageBoxResult.No) <>
               MessageBoxResult.Yes Then Return
            _confirmedTreatment = treatmentKey
        End If
        ' Corrections are appended by index, which relies on the copies staying in the same order
        ' as _files.
        Dim files = _files.Select(
            Function(f)
                Return New SondeoImportFile(f.Kind, f.Table, f.Columns, f.FirstDataRow)
            End Function).ToList()
        For index = 0 To files.Count - 1
            files(index).Corrections.AddRange(
                _files(index).Corrections)
        Next
        InvalidatePreview()
        Dim work = BeginWork()
        Dim token = work.Token
        _status.Text = T("Validating")
        Try
            Dim progress As New Progress(Of Integer)(
                AddressOf UpdateProgress)
            databaseDestination = If(_databaseDestination.IsChecked,
                                     ReadDatabaseDestination(),
                                     Nothing)
            If databaseDestination IsNot Nothing Then
                ' The resolved list replaces the copies and is the one stored for review and
                ' passed to Build.
                files = Await ResolveMissingReferences(files, databaseDestination, settings, token)
            End If
            _reviewFiles = files
            ' Build runs off the UI thread, reporting progress through UpdateProgress.
            Dim result = Await Task.Run(
                Function()
                    Return SondeoTableImport.Build(files, settings, token, progress)
                End Function, token)
            _previewDatabaseSource = databaseDestination
            ' A cancellation that arrives after Build finishes still throws here, before _result
            ' and _settings are overwritten.
            token.ThrowIfCancellationRequested()
            _result = result
            _settings = settings
            If databaseDestination IsNot Nothing Then
                _databaseRequest = ReviewRequest()
                _databaseReview = Await Task.Run(
                    Function()
                        Return SondeoDatabaseImportService.Preview(
                            databaseDestination, _databaseRequest, token)
                    End Function, token)
                _databaseRequest.ExpectedPreviewFingerprint =
                    _databaseReview.Fingerprint
            End If
            ShowPreview()
            ShowDatabaseReview()
            CType(_tabs.Items(2), TabItem).IsEnabled = True
            _tabs.SelectedIndex = 2
            ' No holes gives NoValidHoles; errors without SkipErrors give InvalidRows; otherwise
            ' Ready. For example, 3 holes and 2 errors with SkipErrors off give InvalidRows.
            _status.Text = T(
                If(result.Holes.Count = 0,
                   "NoValidHoles",
                   If(result.ErrorCount > 0 AndAlso
                      Not settings.SkipErrors,
                      "InvalidRows",
                      "Ready")))
            'Mensaje especifico para base de datos
            If _databaseOnly AndAlso result.Holes.Count > 0 Then
                ' In database-only mode, the upsert message replaces Ready under the same
                ' conditions.
                If result.ErrorCount = 0 OrElse
                    settings.SkipErrors Then
                    _status.Text = DT("UpsertReady")
                End If
            End If
            ' This check comes last, so any Blocked row overrides every earlier status message.
            If _databaseReview IsNot Nothing AndAlso
               _databaseReview.Rows.Any(
                    Function(item)
                        Return item.Action = "Blocked"
                    End Function) Then
                _status.Text = RT("BlockedHelp")
            End If
        Finally
            ' EndWork runs on success, failure or cancellation; exceptions still propagate to
            ' NextStep.
            EndWork(work)
        End Try
    End Function

    '###########################################################

    Private Async Sub NextStep(
        sender As Object, e As RoutedEventArgs)
        ' Presses are ignored while work is running.
        If _cancelSource IsNot Nothing Then Return
        Try
            If _tabs.SelectedIndex = 0 Then
                ' On the first tab, the first press only loads sources; a later press moves to the
                ' mapping tab.
                If _files Is Nothing Then
                    Await LoadSources()
                    Return
                End If
                _tabs.SelectedIndex = 1
            Else
                Await BuildPreview()
            End If
        Catch ex As OperationCanceledException
            _status.Text = T("Canceled")
        Catch ex As Exception
            _status.Text = T("Failed", ErrorText(ex.Message))
        End Try
    End Sub

    '################################################################

    Private Async Sub ImportResult(sender As Object, e As RoutedEventArgs)
        ' Importing needs a result from a completed preview.
        If _result Is Nothing OrElse _cancelSource IsNot Nothing Then Return
        Try
            If _databaseDestination.IsChecked Then
                Await SaveDatabaseResult
            Else
                ImportedIndex = SondeoTableImportOperations.Add(_project, _result, _settings, _files, T("Command"), Nothing)
                _refresh.Invoke()
                ' Clearing _result makes a second press return at the first check instead of
                ' adding the same result again.
                _result = Nothing
                _status.Text = T("Imported")
                UpdateButtons()
            End If
        Catch ex As Exception
            _status.Text = T("Failed", ErrorText(ex.Message))
        End Try
    End Sub

End Class
