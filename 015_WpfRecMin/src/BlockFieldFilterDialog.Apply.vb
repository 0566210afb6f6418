' Runs the delete or deactivate step on the preview that Analyze last stored, then restores the
' dialog. ApplyMatches takes the stored snapshot and result and sets _cancellation to mark the
' dialog busy. While it is set, analysis, value queries and source refreshes are refused and
' closing is deferred. It then runs the operation and reports through _refresh and the status
' text. In Finally it clears the preview and either performs a deferred close or reloads the
' sources.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports MelviLor

Partial Public Class BlockFieldFilterDialog

    Private Async Sub DeleteBlocks(sender As Object, e As RoutedEventArgs)
        Await ApplyMatches(False)
    End Sub

    Private Async Sub DeactivateBlocks(sender As Object, e As RoutedEventArgs)
        Await ApplyMatches(True)
    End Sub

    Private Async Function ApplyMatches(deactivate As Boolean) As Task
        If Not _active OrElse _project.IsDisposed OrElse Not If(deactivate, _deactivate.IsEnabled, _delete.IsEnabled) OrElse _snapshot Is Nothing OrElse _result Is Nothing Then
            Return
        End If
        ' Kept in locals because Finally clears both fields.
        Dim snapshot = _snapshot, result = _result
        Dim cancellation As New CancellationTokenSource()
        _cancellation = cancellation
        _analysisCancellation?.Cancel()
        _valuesCancellation?.Cancel()
        For Each target As Control In {_blocks, _fields, _comparison, _value, _delete, _deactivate, _queryValues, _values}
            target.IsEnabled = False
        Next
        Localize(_status, TextBlock.TextProperty, "BlockFieldFilter", If(deactivate, "Deactivating", "Deleting"))
        Localize(_close, ContentControl.ContentProperty, "BlockFieldFilter", "Cancel")
        Try
            ' Yield lets the busy status and disabled inputs render before the operation runs on
            ' this thread. A close request made in the meantime is caught by the checks that
            ' follow.
            Await Task.Yield()
            cancellation.Token.ThrowIfCancellationRequested()
            If Not _active OrElse _project.IsDisposed Then Throw New OperationCanceledException()
            Dim changed = If(deactivate,
                BlockFieldFilterOperations.Deactivate(_project, snapshot, result, T("DeactivateCommand")),
                BlockFieldFilterOperations.Apply(_project, snapshot, result, T("Command")))
            _refresh.Invoke(snapshot.GroupIndex)
            ' For deactivation the second count is all blocks; for deletion it is the remainder,
            ' e.g. 10 blocks with 3 deleted shows 3 and 7.
            Localize(_status, TextBlock.TextProperty, "BlockFieldFilter", If(deactivate, "Deactivated", "Finished"), changed, If(deactivate, snapshot.Blocks.Length, snapshot.Blocks.Length - changed))
        Catch ex As OperationCanceledException
            Localize(_status, TextBlock.TextProperty, "BlockFieldFilter", "Canceled")
        Catch ex As ArgumentException
            Localize(_status, TextBlock.TextProperty, "BlockFieldFilter", ex.Message)
        Catch ex As Exception
            Localize(_status, TextBlock.TextProperty, "BlockFieldFilter", "Failed", ex.Message)
        Finally
            _cancellation = Nothing
            cancellation.Dispose()
            Localize(_close, ContentControl.ContentProperty, "BlockFieldFilter", "Close")
            For Each target As Control In {_blocks, _fields, _comparison, _value, _queryValues, _values}
                target.IsEnabled = _active
            Next
            ' These stay disabled because the preview has been consumed; the refresh below runs a
            ' new analysis, which enables them again.
            _delete.IsEnabled = False
            _deactivate.IsEnabled = False
            _snapshot = Nothing
            _result = Nothing
            If _closingRequested Then
                Close()
            ElseIf _active AndAlso Not _project.IsDisposed Then
                ' Passed on as completion text so this result stays shown above the new preview
                ' status.
                Dim completion = _status.Text
                RefreshSources(snapshot.GroupIndex, completion)
            End If
        End Try
    End Function

End Class
