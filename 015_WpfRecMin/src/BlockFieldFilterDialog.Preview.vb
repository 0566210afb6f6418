' Computes which blocks match the chosen field, comparison and value, and enables the delete and
' deactivate buttons from that result. Each call cancels the previous one and waits 150 ms, so
' fast typing only calculates once. It captures a snapshot on the UI thread and runs the match on
' the thread pool. The snapshot and result it stores are what ApplyMatches later acts on.
Imports System.Globalization
Imports System.Threading
Imports System.Windows.Controls
Imports MelviLor
Imports GalvaRo.Blocks
Imports GarmeRen

Partial Public Class BlockFieldFilterDialog

    Private Async Sub Analyze(Optional completion As String = Nothing)
        ' Skipped while combo boxes are repopulated, while an apply runs, or after closing.
        If _loading OrElse _cancellation IsNot Nothing OrElse Not _active OrElse _project.IsDisposed Then Return
        _analysisCancellation?.Cancel()
        Dim cancellation As New CancellationTokenSource()
        _analysisCancellation = cancellation
        ' Cleared first, so ApplyMatches finds no preview to act on while this one is pending.
        _delete.IsEnabled = False
        _deactivate.IsEnabled = False
        _snapshot = Nothing
        _result = Nothing
        _range.Text = ""
        Try
            Dim choice = TryCast(_blocks.SelectedItem, BlockT3Dialog.Choice)
            Dim field = TryCast(_fields.SelectedItem, BlockFieldDef)
            If choice Is Nothing Then
                If completion Is Nothing Then
                    Localize(_status, TextBlock.TextProperty, "BlockFieldFilter", "NoSources")
                Else
                    _status.Text = completion & Environment.NewLine & T("NoSources")
                End If
                Return
            End If
            If field Is Nothing Then
                Localize(_status, TextBlock.TextProperty, "BlockFieldFilter", "NoFields")
                Return
            End If
            Dim number As Double
            ' The current culture is tried first, then the invariant one, so "1.5" still parses
            ' where a comma is the decimal mark.
            Dim valid = Double.TryParse(_value.Text, NumberStyles.Float, CultureInfo.CurrentCulture, number) OrElse Double.TryParse(
                _value.Text, NumberStyles.Float, CultureInfo.InvariantCulture, number)
            Dim isText = _textField
            ' Text fields are always valid. An invalid number is still calculated as 0 for the
            ' range, but the status shows InvalidValue and the buttons stay disabled.
            valid = isText OrElse valid AndAlso IsFinite(number)
            Dim text = _value.Text
            Dim comparison = _comparison.SelectedIndex
            ' A newer call cancels this delay; the OperationCanceledException that results is
            ' swallowed below.
            Await Task.Delay(150, cancellation.Token)
            Dim snapshot = BlockFieldFilterOperations.Capture(_project, choice.Index, field.Index)
            Localize(_status, TextBlock.TextProperty, "BlockFieldFilter", "Calculating")
            ' The comparison index is cast straight to the enum, so the item order built in
            ' FieldChanged must match the enum order.
            Dim result = Await Task.Run(Function() If(isText,
                BlockFieldFilterOperations.CalculateText(snapshot, CType(comparison, BlockTextComparison), text, cancellation.Token, Nothing),
                BlockFieldFilterOperations.Calculate(snapshot, CType(comparison, BlockFieldComparison), If(valid, number, 0), cancellation.Token, Nothing)), cancellation.Token)
            If Not _active OrElse cancellation.IsCancellationRequested Then Return
            _range.Text = If(isText, T("TextHint"), If(result.Minimum.HasValue, T("Range", result.Minimum.GetValueOrDefault().ToString("G"),
                                             result.Maximum.GetValueOrDefault().ToString("G")), T("NoValues")))
            _status.Text = If(valid, T("Preview", result.Removed, snapshot.Blocks.Length, result.Missing), T("InvalidValue"))
            If completion IsNot Nothing Then _status.Text = completion & Environment.NewLine & _status.Text
            _snapshot = snapshot
            _result = result
            _delete.IsEnabled = valid AndAlso result.Removed > 0
            ' Deactivate is enabled only if some matched block is still active.
            _deactivate.IsEnabled = valid AndAlso snapshot.Blocks.Where(
                Function(block, index) result.Remove(index) AndAlso block.Active).Any()
        Catch ex As OperationCanceledException
        Catch ex As ArgumentException
            Localize(_status, TextBlock.TextProperty, "BlockFieldFilter", ex.Message)
        Catch ex As Exception
            Localize(_status, TextBlock.TextProperty, "BlockFieldFilter", "Failed", ex.Message)
        Finally
            ' A newer call may already own the field, so it is cleared only if it still holds this
            ' call's own source.
            If Equals(_analysisCancellation, cancellation) Then _analysisCancellation = Nothing
            cancellation.Dispose()
        End Try
    End Sub

End Class
