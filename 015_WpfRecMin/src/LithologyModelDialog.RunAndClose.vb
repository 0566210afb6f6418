' Runs lithology model generation from the dialog, handles closing while a run is active, and
' provides an undoable command that turns a remembered implicit link into a node. RunAsync checks
' the inputs and takes snapshots of the source segments and an optional upper surface. It then
' generates the model on a worker thread with progress and cancellation, and checks the snapshots
' again before it accepts the result. While a run is active, `_cancellation` is non-null, and the
' closing and cancel handlers check it. A close during a run becomes a hide, and the real Close
' waits for RunAsync's Finally block. The conversion command edits the live dialog's link lists
' when an active dialog is registered for the project, and edits the saved link memory otherwise.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Media3D
Imports MelviLor
Imports MelviLor.ModeloGeometria
Imports GalvaRo.Blocks
Imports GalvaRo.Lines
Imports GalvaRo.Surfaces
Imports GarmeRen

Partial Public Class LithologyModelDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Execute removes the remembered link and Undo puts it back. Each call looks up the target
    ''' dialog again instead of holding one, so it works after the dialog has closed.
    ''' </summary>
    Private Class LinkNodeConversionCommand
        Implements IEditCommand

        Private ReadOnly _project As ProyectoGeom
        Private ReadOnly _preferences As LithologyModelPreferences
        Private ReadOnly _item As RememberedImplicitLink
        Private ReadOnly _index As Integer
        Private ReadOnly _advanced As Boolean

        Public Sub New(dialog As LithologyModelDialog, item As RememberedImplicitLink, index As Integer)
            If item Is Nothing Then Throw New ArgumentException("ImplicitLinkSourceChanged")
            _project = dialog._project
            _preferences = dialog._preferences
            _item = item
            _index = index
            ' The mode is captured here, so Undo searches the same registry, advanced or normal,
            ' that the command was created for.
            _advanced = dialog._advancedMode
        End Sub

        Public ReadOnly Property Description As String Implements IEditCommand.Description
            Get
                Return T("ImplicitLinkToNode")
            End Get
        End Property

        Public Sub Execute() Implements IEditCommand.Execute
            SetConverted(True)
        End Sub

        Public Sub Undo() Implements IEditCommand.Undo
            SetConverted(False)
        End Sub

        Private Sub SetConverted(converted As Boolean)
            Dim dialog As LithologyModelDialog = Nothing
            Dim dialogReference As WeakReference(Of LithologyModelDialog) = Nothing
            ' A dialog counts only if its weak reference is still alive and it is still active;
            ' FinishClosed clears `_active`.
            Dim hasDialog = (If(_advanced, AdvancedLinkDialogs, LinkDialogs)).TryGetValue(_project, dialogReference) AndAlso dialogReference.TryGetTarget(dialog) AndAlso dialog._active
            If hasDialog Then
                ' The list is the one on screen when the category matches, the stored list for
                ' another category, or a new empty list if that category has none yet.
                Dim links As List(Of ImplicitIntervalLink) = If(dialog._linkCategory = _item.CategoryKey, dialog._intervalLinks, If(dialog._linksByCategory.ContainsKey(_item.CategoryKey), dialog._linksByCategory(_item.CategoryKey), New List(Of ImplicitIntervalLink)))
                ' Links are matched by their remembered form, so every entry equal to the item is
                ' removed, not just the first.
                links.RemoveAll(Function(l)
                                    Dim remembered = dialog.RememberLink(_item.CategoryKey, l)
                                    Return remembered IsNot Nothing AndAlso SameRememberedLink(remembered, _item)
                                End Function)
                ' Undo puts the link back at its old index, clamped to the end: with `_index` 5
                ' and 3 links left, it goes in at position 3.
                If Not converted Then links.Insert(Math.Min(_index, links.Count), _item.Link)
                ' The write-back is needed when the list was newly created above, because
                ' otherwise the reinserted link would be lost.
                If dialog._linkCategory <> _item.CategoryKey Then dialog._linksByCategory(_item.CategoryKey) = links
                dialog._linksEdited = True
                ' Cached results are cleared because they were built from the old links.
                dialog._result = Nothing
                dialog._implicitResult = Nothing
                ' After conversion nothing is selected (-1). After undo the reinserted link is
                ' selected, with the index clamped to the last position.
                If dialog._linkCategory = _item.CategoryKey Then dialog.RefreshImplicitLinks(If(converted, -1, Math.Min(_index, links.Count - 1)))
                Return
            End If

            ' With no active dialog, the persisted memory is edited. Here Undo appends the item
            ' instead of restoring its position.
            Dim memory = _preferences.ReadIntervalLinks()
            memory.Links.RemoveAll(Function(l) SameRememberedLink(l, _item))
            If Not converted Then memory.Links.Add(_item)
            _preferences.SaveIntervalLinks(memory)
        End Sub

    End Class


    Private Class LocalEllipsoidChoice
        Public Index As Integer
        Public Group As TriangleGroup
        Public Definition As EllipsoidDefinition
    End Class

    Private Class RingPoint
        Public Screen As Point
        Public Position As System.Windows.Media.Media3D.Point3D
    End Class

    Public Class UpperLimitChoice
        Public Property Name As String
        Public Property Reference As EntityRef?
        Public Property Group As IEntityGroup
    End Class

    ''' <summary>
    ''' The flag stops FinishClosed from saving the links a second time. While a calculation is
    ''' running, the close is cancelled and the window is only hidden.
    ''' </summary>
    Private Sub SaveLinksOnClosing(s As Object, e As CancelEventArgs)
        SaveRememberedImplicitLinks()
        _linksSavedBeforeClosing = True
        If _cancellation IsNot Nothing Then
            e.Cancel = True
            Hide()
        End If
    End Sub

    Private Sub UpdateVotePanel()
        ' The vote panel applies only to the method at index 1.
        _votePanel.Visibility = If(_method.SelectedIndex = 1, Visibility.Visible, Visibility.Collapsed)
        ParametersChanged()
    End Sub

    Private Sub NotifyParametersChanged()
        ParametersChanged()
    End Sub

    Private Sub SelectControlTab()
        ' Action 4 opens the links tab and any other nonzero action opens the controls tab. Action
        ' 0 leaves the tab unchanged.
        Dim page = If(_controlAction.SelectedIndex = 4, "LinksTab", If(_controlAction.SelectedIndex > 0, "ControlsTab", ""))
        If page.Length > 0 Then _workspaceTabs.SelectedItem = _workspacePages(page)
    End Sub

    ''' <summary>
    ''' During a run this button acts as Cancel: it only asks the background calculation to stop and
    ''' leaves the window open.
    ''' </summary>
    Private Sub CancelOrClose()
        If _cancellation IsNot Nothing Then
            _backgroundCalculation.Cancel()
            Return
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Marking the dialog inactive stops pending commands and runs from using it, and removing the
    ''' handler stops project changes from reaching it.
    ''' </summary>
    Private Sub FinishClosed()
        If Not _linksSavedBeforeClosing Then SaveRememberedImplicitLinks()
        _active = False
        RemoveHandler _project.ProyectoModificado, AddressOf RefreshUpperChoices
    End Sub

    Private Async Function RunAsync(commit As Boolean) As Task
        If _implicitMode Then
            Await RunImplicitAsync(commit)
            Return
        End If
        ' This prevents a second run from starting on top of one in progress, or on a closed
        ' dialog or disposed project.
        If _cancellation IsNot Nothing OrElse Not _active OrElse _project.IsDisposed Then Return
        If Not BackgroundCalculation.CanStart(_project) Then
            _status.Text = BackgroundCalculation.T("OtherRunning")
            Return
        End If
        _progress.Value = 0
        _progress.IsIndeterminate = False
        Dim upperSnapshot As LithologyModelOperations.UpperLimitSnapshot = Nothing
        Dim options As LithologyModelParameters
        Dim holes As Sondeo()
        Dim sourceField As String
        Dim source As LithologySegment()
        Dim samples As LithologySegment()
        ' Input errors raise ArgumentException, and its message is used as the localization key
        ' for the status text.
        Try
            options = ReadOptions(True)
            holes = SelectedHoles()
            sourceField = FieldName()
            source = LithologyModelOperations.Capture(_project, holes, sourceField)
            samples = ApplyModelColors(source)
            If String.IsNullOrWhiteSpace(_name.Text) Then Throw New ArgumentException("InvalidName")
        Catch ex As ArgumentException
            _progress.Value = 0
            _progress.IsIndeterminate = False
            Localize(_status, TextBlock.TextProperty, "LithologyModel", ex.Message)
            Return
        End Try

        Dim resultName = _name.Text.Trim()
        ' Setting `_cancellation` marks a run as in progress for the closing and cancel handlers.
        Dim cancellation As New CancellationTokenSource()
        _cancellation = cancellation
        _settings.IsEnabled = False
        _preview.IsEnabled = False
        _generate.IsEnabled = False
        Localize(_close, ContentControl.ContentProperty, "LithologyModel", "Cancel")
        _progress.Value = 0
        Localize(_status, TextBlock.TextProperty, "LithologyModel", "Calculating")
        Dim completed = False
        Dim canceled = False
        Try
            Try
                ' Returning here still runs the outer Finally, which restores the controls.
                If Not _backgroundCalculation.Begin() Then Return
                Dim choice = TryCast(_upperLimit.SelectedItem, UpperLimitChoice)
                If choice IsNot Nothing AndAlso choice.Reference.HasValue Then
                    upperSnapshot = LithologyModelOperations.CaptureUpperLimit(_project, choice.Reference.Value, cancellation.Token)
                    ' This rejects the selection if the group behind the chosen upper limit
                    ' changed after the choice list was built.
                    If choice.Group IsNot upperSnapshot.Group Then Throw New ArgumentException("ChangedUpperSurface")
                End If
                Dim upperFaces As ProjectionFace() = Nothing
                If upperSnapshot IsNot Nothing Then
                    Try
                        upperFaces = Await Task.Run(upperSnapshot.Prepare, cancellation.Token)
                    Catch ex As ArgumentException
                        _progress.Value = 0
                        _progress.IsIndeterminate = False
                        Throw New ArgumentException("InvalidUpperSurface", ex)
                    End Try
                End If

                ' The JSON round trip makes a deep copy, so scaling the preview does not change
                ' the options that are saved and attached to a committed result.
                Dim modelOptions = JsonSerializer.Deserialize(Of LithologyModelParameters)(JsonSerializer.Serialize(options))
                Dim reduced = False
                If Not commit Then
                    Dim grid = modelOptions.Grid()
                    ' A binary search finds the smallest stride that brings
                    ' ceil(x/s)·ceil(y/s)·ceil(z/s) to 12000 cells or fewer. For a 100×100×10
                    ' grid, stride 2 gives 50·50·5 = 12500, which is too many, and stride 3 gives
                    ' 34·34·4 = 4624, so the stride is 3.
                    Dim low = 1
                    Dim high = Math.Max(grid.Item1, Math.Max(grid.Item2, grid.Item3))
                    While low < high
                        Dim middle = low + (high - low) \ 2
                        If Math.Ceiling(grid.Item1 / middle) * Math.Ceiling(grid.Item2 / middle) * Math.Ceiling(grid.Item3 / middle) > 12000 Then
                            low = middle + 1
                        Else
                            high = middle
                        End If
                    End While
                    Dim stride = low
                    reduced = stride > 1
                    ' Multiplying the cell sizes by the stride covers the same extent with fewer
                    ' cells.
                    modelOptions.SizeX *= stride
                    modelOptions.SizeY *= stride
                    modelOptions.SizeZ *= stride
                End If

                ' The Progress object is created on the UI thread, so its reports update the bar
                ' there. Reports that arrive after cancellation are ignored.
                Dim progress As New Progress(Of Integer)(Sub(value) If Not cancellation.IsCancellationRequested Then _progress.Value = value)
                Dim result As LithologyModelResult = Await Task.Run(Function() LithologyModel.Generate(samples, modelOptions, cancellation.Token, progress, Nothing, upperFaces), cancellation.Token)
                cancellation.Token.ThrowIfCancellationRequested()
                If Not _active OrElse _project.IsDisposed Then Throw New OperationCanceledException()
                ' Segments are captured again and compared, so a result built from drill-hole data
                ' that changed during the run is rejected.
                If Not source.SequenceEqual(LithologyModelOperations.Capture(_project, holes, sourceField)) Then Throw New ArgumentException("ChangedSource")
                If upperSnapshot IsNot Nothing AndAlso Not upperSnapshot.Matches(_project) Then Throw New ArgumentException("ChangedUpperSurface")
                ' Scene inputs are stored only after every check passes, so DrawScene never mixes
                ' data from a rejected run.
                _upperFaces = If(upperFaces, Array.Empty(Of ProjectionFace)())
                _samples = samples
                _traces = LithologyModelOperations.CaptureTraces(_project, holes)
                If commit Then
                    ' Only a commit adds the result to the project and refreshes the caller with
                    ' its index; a preview only keeps it in the dialog.
                    Dim index = LithologyModelOperations.AddResult(_project, result, options, resultName, T("Title"))
                    _refresh.Invoke(index)
                    _result = result
                Else
                    _result = result
                End If
                Localize(_status, TextBlock.TextProperty, "LithologyModel", If(commit, "Finished", If(reduced, "ReducedPreview", "PreviewFinished")), result.Blocks.Count, result.Assigned, result.Unknown)
                ' A failure to save preferences does not fail the run; a notice is appended to the
                ' status.
                Try
                    _preferences.Save(options)
                Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                    _status.Text &= Environment.NewLine & T("PreferencesFailed")
                End Try
                DrawScene()
                _progress.Value = 100
                completed = True
            Catch ex As OperationCanceledException
                canceled = True
                _progress.Value = 0
                _progress.IsIndeterminate = False
                Localize(_status, TextBlock.TextProperty, "LithologyModel", "Canceled")
            Catch ex As ArgumentException
                _progress.Value = 0
                _progress.IsIndeterminate = False
                Localize(_status, TextBlock.TextProperty, "LithologyModel", ex.Message)
            Catch ex As Exception
                _progress.Value = 0
                _progress.IsIndeterminate = False
                Localize(_status, TextBlock.TextProperty, "LithologyModel", "Failed", ex.Message)
            End Try
        Finally
            ' The controls are restored whatever the outcome. Preview and generate stay disabled
            ' if the dialog stopped being active during the run.
            _cancellation = Nothing
            cancellation.Dispose()
            _settings.IsEnabled = True
            _preview.IsEnabled = _active
            _generate.IsEnabled = _active
            Localize(_close, ContentControl.ContentProperty, "LithologyModel", "Close")
            ' A refresh of upper-limit choices that was held back during the run is done now.
            If _activityRefreshPending Then RefreshUpperChoices()
            _backgroundCalculation.Complete(completed, canceled)
            ' A close requested during the run is carried out only after cleanup has finished.
            If _closingRequested Then Close()
        End Try
    End Function

End Class
