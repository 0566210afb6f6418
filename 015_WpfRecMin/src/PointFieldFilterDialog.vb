' A dialog that previews and applies a comparison filter on one point group's field, deleting or
' deactivating the matching points. Analyze parses the value and waits briefly. It then captures a
' snapshot and calculates a result on a background task, storing the snapshot and result that
' Apply later consumes. The two token sources coordinate the work: while _work is set, Analyze and
' Changed do nothing. Apply cancels any pending preview, then reruns Analyze with its completion
' message. Project modifications trigger a fresh preview until the dialog closes.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports MelviLor
Imports GalvaRo.Blocks
Imports GarmeRen

Public Class PointFieldFilterDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Only the listed keys come from the PointFieldFilter section; others such as "Comparison",
    ''' "Cancel" or "Failed" are delegated to BlockFieldFilterDialog.T.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return If(New String() {"Title", "Field", "Hint", "Preview", "Finished", "Deactivated", "Command", "DeactivateCommand", "NoSources", "Deleting", "Deactivating"}.Contains(key),
                  RMFreeCore.Localization.LocalizationService.T("PointFieldFilter", key, args),
                  BlockFieldFilterDialog.T(key, args))
    End Function

    Private ReadOnly _project As ProyectoGeom
    Private ReadOnly _index As Integer
    Private ReadOnly _refresh As Action
    Private ReadOnly _field As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _comparison As New ComboBox With {.Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _value As New TextBox With {.Text = "0", .Margin = New Thickness(0, 4, 0, 12)}
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 12, 0, 8)}
    Private ReadOnly _delete As New Button
    Private ReadOnly _deactivate As New Button
    Private ReadOnly _close As New Button
    ''' <summary>
    ''' _source and _result are cleared at the start of each analysis and set together only after an
    ''' uncancelled calculation, so Apply always sees a matching pair.
    ''' </summary>
    Private _source As PointFieldFilterOperations.Snapshot
    Private _result As BlockFieldFilterResult
    Private _analysis, _work As CancellationTokenSource
    ''' <summary>
    ''' Becomes False on close so that late async continuations stop updating the window.
    ''' </summary>
    Private _active As Boolean = True

    Public Sub New(project As ProyectoGeom, index As Integer, refresh As Action)
        If Not PointFieldFilterOperations.Available(project, index) Then Throw New ArgumentException("InvalidSource")
        _project = project : _index = index : _refresh = refresh
        Title = T("Title") : Width = 560 : SizeToContent = SizeToContent.Height
        ' The height cap never drops below 420; for example, a 1040-pixel work area gives 980.
        MaxHeight = Math.Max(420, SystemParameters.WorkArea.Height - 60)
        ShowInTaskbar = False : WindowStartupLocation = WindowStartupLocation.CenterOwner
        Dim panel As New StackPanel With {.Margin = New Thickness(18)}
        panel.Children.Add(New TextBlock With {.Text = T("Field")})
        panel.Children.Add(_field)
        panel.Children.Add(New TextBlock With {.Text = T("Comparison")})
        panel.Children.Add(_comparison)
        ' The item order must match the numeric values of BlockFieldComparison, because Analyze
        ' casts SelectedIndex directly to that enum.
        _comparison.ItemsSource = {T("GreaterOrEqual"), T("Greater"), T("Less"), T("LessOrEqual"), T("Equal"), T("NotEqual")}
        _comparison.SelectedIndex = 0
        panel.Children.Add(New TextBlock With {.Text = T("Value")})
        panel.Children.Add(_value)
        panel.Children.Add(New TextBlock With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap})
        panel.Children.Add(_status)
        Dim buttons As New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right}
        For Each item In {(_deactivate, "Deactivate"), (_delete, "Delete"), (_close, "Close")}
            item.Item1.Content = T(item.Item2) : item.Item1.Margin = New Thickness(4) : item.Item1.Padding = New Thickness(10, 6, 10, 6)
            buttons.Children.Add(item.Item1)
        Next
        panel.Children.Add(buttons)
        Dim scroll As New ScrollViewer With {.Content = panel, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto}
        Content = scroll
        AddHandler _value.TextChanged, Sub() Analyze()
        AddHandler _comparison.SelectionChanged, Sub() Analyze()
        AddHandler _delete.Click, Async Sub() Await Apply(False)
        AddHandler _deactivate.Click, Async Sub() Await Apply(True)
        AddHandler _close.Click, Sub() Close()
        AddHandler _project.ProyectoModificado, AddressOf Changed
        ' On close, in-flight preview and apply work is cancelled and the project event is
        ' detached, so the project no longer calls into this window.
        AddHandler Closed, Sub()
                               _active = False : _analysis?.Cancel() : _work?.Cancel()
                               RemoveHandler _project.ProyectoModificado, AddressOf Changed
                           End Sub
        Analyze()
    End Sub

    Private Sub Changed()
        ' Changes made during Apply are skipped here, because Apply's Finally reanalyzes anyway.
        If _work Is Nothing Then Analyze()
    End Sub

    Private Async Sub Analyze(Optional completion As String = Nothing)
        If Not _active OrElse _work IsNot Nothing OrElse _project.IsDisposed Then Return
        ' Cancelling the previous run means only the latest analysis publishes results; the action
        ' buttons stay disabled until it does.
        _analysis?.Cancel() : _delete.IsEnabled = False : _deactivate.IsEnabled = False
        _source = Nothing : _result = Nothing
        If Not PointFieldFilterOperations.Available(_project, _index) Then
            _status.Text = If(completion Is Nothing, "", completion & Environment.NewLine) & T("NoSources")
            Return
        End If
        Dim token As New CancellationTokenSource
        _analysis = token
        Try
            Dim group = _project.Puntos.Groups(_index)
            _field.Text = group.Name & " · " & If(String.IsNullOrWhiteSpace(group.ColorFieldName), T("Value"), group.ColorFieldName)
            Dim value As Double, comparison As BlockFieldComparison
            ' The current culture is tried first, then invariant. Under a comma-decimal culture
            ' "1.5" fails the first parse and yields 1.5 from the second. NaN and infinities are
            ' rejected.
            If Not (Double.TryParse(_value.Text, NumberStyles.Float, CultureInfo.CurrentCulture, value) OrElse Double.TryParse(_value.Text, NumberStyles.Float, CultureInfo.InvariantCulture, value)) OrElse Not IsFinite(value) Then
                _status.Text = T("InvalidValue") : Return
            End If
            comparison = CType(_comparison.SelectedIndex, BlockFieldComparison)
            ' This 150 ms delay debounces typing. A newer keystroke cancels this token, and the
            ' resulting OperationCanceledException is silently caught.
            Await Task.Delay(150, token.Token)
            ' The snapshot is taken on the UI thread before Task.Run, so the calculation works
            ' only on captured data.
            Dim src = PointFieldFilterOperations.Capture(_project, _index)
            Dim result = Await Task.Run(Function() PointFieldFilterOperations.Calculate(src, comparison, value, token.Token), token.Token)
            ' Rechecked after the await because the window may have closed or a newer analysis may
            ' have started meanwhile.
            If Not _active OrElse token.IsCancellationRequested Then Return
            _source = src : _result = result
            _status.Text = If(completion Is Nothing, "", completion & Environment.NewLine) & T("Preview", result.Removed, src.Indices.Length, result.Missing)
            If result.Minimum.HasValue Then _status.Text &= Environment.NewLine & T("Range", result.Minimum, result.Maximum)
            _delete.IsEnabled = result.Removed > 0
            ' Deactivate is offered only if some point marked for removal is still active. Remove
            ' is indexed by position within Indices, while Before is looked up by the point index
            ' itself.
            _deactivate.IsEnabled = src.Indices.Where(Function(index, relative) result.Remove(relative) AndAlso src.Before(index).Active).Any()
        Catch ex As OperationCanceledException
        Catch ex As Exception
            If Not token.IsCancellationRequested Then _status.Text = T("Failed", ex.Message)
        Finally
            ' The field is cleared only if no newer run has replaced it with its own token.
            If ReferenceEquals(_analysis, token) Then _analysis = Nothing
            token.Dispose()
        End Try
    End Sub

    Private Async Function Apply(deactivate As Boolean) As Task
        ' Rechecking the button state makes a stale or repeated click do nothing.
        If Not _active OrElse _source Is Nothing OrElse _result Is Nothing OrElse Not If(deactivate, _deactivate.IsEnabled, _delete.IsEnabled) Then Return
        Dim source = _source, result = _result, token As New CancellationTokenSource
        ' Setting _work blocks Analyze and Changed until the Finally block.
        _work = token : _analysis?.Cancel()
        For Each item As Control In {_comparison, _value, _delete, _deactivate} : item.IsEnabled = False : Next
        _close.Content = T("Cancel") : _status.Text = T(If(deactivate, "Deactivating", "Deleting"))
        Dim completion As String = Nothing
        Try
            ' Yielding lets the disabled controls and status text render before the synchronous
            ' Apply runs.
            Await Task.Yield()
            token.Token.ThrowIfCancellationRequested()
            Dim affected = PointFieldFilterOperations.Apply(_project, source, result, deactivate, T(If(deactivate, "DeactivateCommand", "Command")))
            _refresh.Invoke()
            ' Deactivation reports affected out of the total. Deletion reports affected and
            ' remaining; for example, 100 points with 30 deleted gives 30 and 70.
            completion = T(If(deactivate, "Deactivated", "Finished"), affected, If(deactivate, source.Indices.Length, source.Indices.Length - affected))
        Catch ex As OperationCanceledException
            completion = T("Canceled")
        Catch ex As Exception
            completion = T("Failed", ex.Message)
        Finally
            ' Only the inputs are re-enabled here; Analyze then re-enables delete and deactivate
            ' based on the recalculated result, prefixing the completion message.
            _work = Nothing : token.Dispose() : _close.Content = T("Close")
            _comparison.IsEnabled = True : _value.IsEnabled = True
            If _active Then Analyze(completion)
        End Try
    End Function

End Class
