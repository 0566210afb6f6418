' Builds an implicit lithology model for the first included category, either as a preview or as a
' mesh added to the project. Inputs are read and validated on the UI thread, and interval links
' are then resolved and confirmed. Upper-limit preparation, constraint building and model
' generation run on worker tasks, and a preview may use a coarsened grid. After the awaits, the
' project data is captured again and compared, so a result is kept only if its inputs are still
' current. _cancellation marks a run in progress, and the Finally block restores the controls and
' closes the _backgroundCalculation Begin/Complete pair.
Imports System.IO
Imports System.Text.Json
Imports System.Threading
Imports System.Windows.Controls
Imports MelviLor
Imports GalvaRo.Blocks
Imports GalvaRo.Lines
Imports GalvaRo.Structured
Imports GalvaRo.Surfaces
Imports GarmeRen

Partial Public Class LithologyModelDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' When commit is True the result is added to the project as a smoothed mesh; when False it is
    ''' only stored for display in the dialog.
    ''' </summary>
    Private Async Function RunImplicitAsync(commit As Boolean) As Task
        ' A non-null _cancellation means a run is already underway, so this guard prevents
        ' overlapping runs.
        If _cancellation IsNot Nothing OrElse Not _active OrElse _project.IsDisposed Then Return
        If Not BackgroundCalculation.CanStart(_project) Then
            _status.Text = BackgroundCalculation.T("OtherRunning")
            Return
        End If

        _progress.Value = 0
        _progress.IsIndeterminate = False
        ' These defaults stay in effect when local ellipsoids are off; the signature is only
        ' compared later if UseLocalEllipsoids is set.
        Dim localEllipsoids = Array.Empty(Of ImplicitLocalEllipsoid)()
        Dim localMeshSignature = ""
        Dim options As LithologyModelParameters
        Dim holes As Sondeo()
        Dim sourceField As String
        Dim sources As LithologySegment()
        Dim segmentSamples As LithologySegment()
        Dim implicitSources As LithologySegment()
        Dim generalRegularization As Double
        ' Validation failures arrive as ArgumentException whose Message is used as a localization
        ' key such as "InvalidName", not as display text.
        Try
            RefreshLocalEllipsoidChoices(False)
            options = ReadOptions(True)
            holes = SelectedHoles()
            sourceField = FieldName()
            If options.UseLocalEllipsoids Then
                localEllipsoids = CaptureLocalEllipsoidInputs()
                localMeshSignature = LocalEllipsoidSignature(VisibleLocalEllipsoids())
            End If
            sources = LithologyModelOperations.Capture(_project, holes, sourceField)
            segmentSamples = ApplyModelColors(sources)
            ' Only IncludedCategories(0) is modeled, so the implicit sources are captured for that
            ' single category.
            implicitSources = LithologyModelOperations.CaptureImplicit(_project, holes, sourceField, options.IncludedCategories(0))
            generalRegularization = ReadControlNumber(_regularization.Text)
            ' generalRegularization is kept separately so the status can later report whether the
            ' solver used a smaller value.
            options.RbfRegularization = generalRegularization
            If String.IsNullOrWhiteSpace(_name.Text) Then Throw New ArgumentException("InvalidName")
        Catch ex As ArgumentException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "LithologyModel", ex.Message)
            Return
        End Try
        SwitchImplicitCategory()
        ' Links are only used in advanced mode or with local ellipsoids; otherwise an empty array
        ' makes every link step below a no-op.
        Dim links = If(_advancedMode OrElse options.UseLocalEllipsoids, _intervalLinks.ToArray(), Array.Empty(Of ImplicitIntervalLink)())
        Try
            ImplicitIntervalLinks.ValidateAnchors(links, sources, options.IncludedCategories(0))
            links = ImplicitIntervalLinks.ResolveContacts(links, implicitSources)
            If Not _advancedMode Then ImplicitIntervalLinks.ValidateResolution(links, options)
            ' Declining the confirmation returns silently, leaving the status text and progress
            ' unchanged.
            If Not ConfirmImplicitLinks(links, implicitSources, options.IncludedCategories(0)) Then Return
        Catch ex As ArgumentException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "LithologyModel", ex.Message)
            Return
        End Try
        Dim manualControls = _manualControls.ToArray()
        Dim modelName = _name.Text.Trim()
        Dim category = options.IncludedCategories(0)
        Dim color = segmentSamples.First(Function(value) value.Category = category).ColorArgb

        ' Storing the source in _cancellation is what makes the guard at the top reject a second
        ' run until Finally clears it.
        Dim cancellation = New CancellationTokenSource()
        _cancellation = cancellation
        _settings.IsEnabled = False
        _preview.IsEnabled = False
        _generate.IsEnabled = False
        _controlAction.IsEnabled = False
        _progress.Value = 0
        Localize(_status, TextBlock.TextProperty, "LithologyModel", "ImplicitCalculating")
        Localize(_close, ContentControl.ContentProperty, "LithologyModel", "Cancel")
        Dim completed = False
        Dim canceled = False

        Try
            ' Returning here still runs Finally, so Complete is called even when Begin refused.
            If Not _backgroundCalculation.Begin() Then Return
            Dim preparedUpperData As LithologyModelOperations.UpperLimitSnapshot = Nothing
            Dim topFaces As ProjectionFace() = Nothing
            Dim selectedUpper = TryCast(_upperLimit.SelectedItem, UpperLimitChoice)
            ' The upper limit is captured on the UI thread and only its Prepare step runs on a
            ' worker; a changed group identity means the selection refers to a replaced surface.
            If selectedUpper IsNot Nothing AndAlso selectedUpper.Reference IsNot Nothing Then
                preparedUpperData = LithologyModelOperations.CaptureUpperLimit(_project, selectedUpper.Reference.Value, cancellation.Token)
                If Not Object.ReferenceEquals(selectedUpper.Group, preparedUpperData.Group) Then Throw New ArgumentException("ChangedUpperSurface")

                topFaces = Await Task.Run(Of ProjectionFace())(preparedUpperData.Prepare, cancellation.Token)
            End If

            ' The JSON round trip gives an independent copy, so scaling the cell sizes below
            ' leaves options unchanged for the minimum-size, thickness and preference steps.
            Dim settingsJson = JsonSerializer.Serialize(options)
            Dim sampledOptions = JsonSerializer.Deserialize(Of LithologyModelParameters)(settingsJson)
            Dim hasRealRegularization = False
            ' Grid coarsening applies only to simple-mode previews with fixed sampling and no
            ' local ellipsoids; commits always use the full grid.
            If Not _advancedMode AndAlso Not commit AndAlso Not options.UseLocalEllipsoids AndAlso
                    sampledOptions.ImplicitSampling = ImplicitSamplingMode.Fixed Then
                Dim grid = sampledOptions.Grid()
                Dim samplingFactor = 1
                ' The factor doubles until the coarsened cell count is at most 20000, e.g. a
                ' 100×80×50 grid: factor 2 gives 50×40×25=50000, factor 4 gives 25×20×13=6500, so
                ' 4 is used.
                While Math.Ceiling(CDbl(grid.Item1) / samplingFactor) * Math.Ceiling(CDbl(grid.Item2) / samplingFactor) * Math.Ceiling(CDbl(grid.Item3) / samplingFactor) > 20000R
                    samplingFactor *= 2
                End While
                If links.Length > 0 Then
                    Dim spacing = Math.Max(options.SizeX, Math.Max(options.SizeY, options.SizeZ))
                    ' The factor is halved back while four coarse cells would exceed the thinnest
                    ' link interval, e.g. spacing 2 and minimum thickness 10: 4·2·4=32 and
                    ' 4·2·2=16 both exceed 10, so the factor drops to 1.
                    While samplingFactor > 1 AndAlso 4 * spacing * samplingFactor > ImplicitIntervalLinks.MinimumThickness(links, options) + 0.0000000001
                        samplingFactor \= 2
                    End While
                End If
                ' Any remaining coarsening adds the "ImplicitReduced" note to the status.
                hasRealRegularization = samplingFactor > 1
                sampledOptions.SizeX *= samplingFactor
                sampledOptions.SizeY *= samplingFactor
                sampledOptions.SizeZ *= samplingFactor
            End If

            ' Each segment's borehole label is replaced by BoreholeKey and Borehole joined with a
            ' colon.
            Dim keyedSources = implicitSources.Select(Function(s) New LithologySegment(s.A, s.B, s.Category, s.ColorArgb, s.BoreholeKey + ":" + s.Borehole, Nothing)).ToArray()
            ' minimumSize comes from the unscaled options, so constraints follow the
            ' full-resolution cell size even when generation is coarsened.
            Dim minimumSize = Math.Min(options.SizeX, Math.Min(options.SizeY, options.SizeZ))
            Dim controls = Await Task.Run(Function() If(_advancedMode, AdvancedImplicitLinks.Constraints(keyedSources, category, options, manualControls, cancellation.Token), ImplicitLithology.Constraints(keyedSources, category, minimumSize, manualControls, cancellation.Token)), cancellation.Token)
            ' Progress(Of T) captures the UI synchronization context here, so
            ' DisplayImplicitProgress runs on the UI thread while generation is on a worker.
            Dim progress = New Progress(Of ImplicitModelProgress)(AddressOf DisplayImplicitProgress)
            Dim continuitySystem = _advancedRequireContinuity.IsChecked
            ' Generation receives sampledOptions, possibly coarsened; only the advanced path also
            ' takes the continuity checkbox value.
            Dim result = Await Task.Run(Function() If(_advancedMode, AdvancedImplicitLithology.Generate(controls, sampledOptions, color, topFaces, sampledOptions.RbfRegularization, cancellation.Token, Nothing, progress, links, localEllipsoids, continuitySystem), ImplicitLithology.Generate(controls, sampledOptions, color, topFaces, sampledOptions.RbfRegularization, cancellation.Token, Nothing, progress, links, localEllipsoids)), cancellation.Token)
            cancellation.Token.ThrowIfCancellationRequested()

            ' A dialog deactivated or a project disposed during the await is treated as
            ' cancellation.
            If Not _active OrElse _project.IsDisposed Then Throw New OperationCanceledException()
            ' Sources are captured again and compared, so a result computed from data edited
            ' during the run is rejected instead of stored.
            If Not sources.SequenceEqual(LithologyModelOperations.Capture(_project, holes, sourceField)) Then Throw New ArgumentException("ChangedSource")
            If Not implicitSources.SequenceEqual(LithologyModelOperations.CaptureImplicit(_project, holes, sourceField, category)) Then Throw New ArgumentException("ChangedSource")
            If preparedUpperData IsNot Nothing AndAlso Not preparedUpperData.Matches(_project) Then Throw New ArgumentException("ChangedUpperSurface")
            If options.UseLocalEllipsoids AndAlso localMeshSignature <> LocalEllipsoidSignature(VisibleLocalEllipsoids()) Then Throw New ArgumentException("ImplicitLocalSourcesChanged")

            ' Results are stored only after every staleness check has passed.
            _implicitResult = result
            _observations = controls
            _samples = segmentSamples
            _upperFaces = If(topFaces, Array.Empty(Of ProjectionFace)())
            If commit Then
                ' The committed mesh gets vertex smoothing, and _refresh receives the new group's
                ' index.
                Dim index = BlockEnvelopeOperations.AddMesh(_project, result.Mesh, modelName, T(If(_advancedMode, "ImplicitAdvancedTitle", "ImplicitTitle")))
                _project.Triangulos.Groups(index).Suavizado = True
                _project.Triangulos.Groups(index).SmoothingMode = TriangleSmoothingMode.Vertex
                _refresh.Invoke(index)
            End If
            Localize(_status, TextBlock.TextProperty, "LithologyModel", If(commit, "ImplicitFinished", "ImplicitPreviewFinished"),
                     result.Mesh.Triangles.Count, result.Volume,
                     controls.Count(Function(control) control.Kind = ImplicitControlKind.Contact), result.Residual)
            If hasRealRegularization Then _status.Text += Environment.NewLine + T("ImplicitReduced")
            If result.Sampling IsNot Nothing Then
                _status.Text += Environment.NewLine + T("ImplicitAdaptiveFinished", result.Sampling.Cells, result.Sampling.Evaluations,
                                                         result.Sampling.MinimumStep, result.Sampling.MaximumStep)
            End If
            ' Differing general and used values get the separate-regularization message; otherwise
            ' a value below the requested one is reported as adaptive.
            If result.GeneralRegularizationUsed <> result.RegularizationUsed Then
                _status.Text += Environment.NewLine + T("ImplicitSeparateRegularizationUsed",
                                                           result.GeneralRegularizationUsed, result.RegularizationUsed)
            ElseIf result.RegularizationUsed < generalRegularization Then
                _status.Text += Environment.NewLine + T("ImplicitAdaptiveRegularizationUsed",
                                                           result.RegularizationUsed)
            End If
            If links.Length > 0 Then
                ' A negative DisconnectedLinks means the check was skipped, a positive one is a
                ' warning count, and zero reports all links verified.
                Dim linkStatus = If(result.DisconnectedLinks < 0, T("ImplicitLinkCheckSkipped"), If(result.DisconnectedLinks > 0,
                                                                                                        T("ImplicitLocalLinkWarning", result.DisconnectedLinks), T("ImplicitLinksVerified", links.Length)))
                _status.Text += Environment.NewLine + linkStatus
            End If
            If options.UseLocalEllipsoids Then _status.Text += Environment.NewLine + T("ImplicitLocalEllipsoidsUsed", result.LocalEllipsoids.Length)
            If _linkConflictCount > 0 Then _status.Text += Environment.NewLine + T("ImplicitLinkConflictStatus", _linkConflictCount)
            ' Only IO and access failures while saving preferences are downgraded to a status
            ' note; the model result is already stored.
            Try
                SaveImplicitSamplingPreferences(options)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                _status.Text += Environment.NewLine + T("PreferencesFailed")
            End Try
            DrawScene()
            _progress.Value = 100
            completed = True
        Catch ex As OperationCanceledException
            canceled = True
            _progress.Value = 0
            _progress.IsIndeterminate = False
            ' Cancellation, whether from the token or from the closed dialog above, resets
            ' progress and shows the canceled status.
            Localize(_status, TextBlock.TextProperty, "LithologyModel", "Canceled")
        Catch ex As ArgumentException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "LithologyModel", ex.Message)
        Catch ex As Exception
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "LithologyModel", "Failed", ex.Message)
        Finally
            ' Finally runs on every path, clearing the in-progress marker and restoring the
            ' controls whatever the outcome.
            _cancellation = Nothing
            cancellation.Dispose()
            _settings.IsEnabled = True
            _preview.IsEnabled = _active
            _generate.IsEnabled = _active
            _controlAction.IsEnabled = True
            Localize(_close, ContentControl.ContentProperty, "LithologyModel", "Close")
            ' When the refresh returns True and this run used local ellipsoids, the stored result
            ' is dropped and the scene redrawn without it.
            If RefreshLocalEllipsoidChoices(False) AndAlso options.UseLocalEllipsoids Then
                _implicitResult = Nothing
                DrawScene()
            End If
            ' An upper-choice refresh deferred during the run is carried out now.
            If _activityRefreshPending Then RefreshUpperChoices()
            _backgroundCalculation.Complete(completed, canceled)
            ' A close requested while the run was active is carried out only after cleanup and
            ' Complete.
            If _closingRequested Then Close()
        End Try
    End Function

End Class
