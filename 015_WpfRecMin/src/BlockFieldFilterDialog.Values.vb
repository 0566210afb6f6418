' Loads the values GetValues returns for the chosen field on the thread pool and offers them in
' the _values drop-down. Picking one copies it into the value box, which triggers a new preview.
Imports System.Threading
Imports System.Windows.Controls
Imports MelviLor
Imports GalvaRo.Blocks
Imports GarmeRen

Partial Public Class BlockFieldFilterDialog

    ''' <summary>
    ''' Pairs the raw value written to the value box with the label shown; an empty value is shown
    ''' under a localized placeholder label.
    ''' </summary>
    Private Class ValueChoice
        Public Property Label As String
        Public Property Value As String
    End Class

    Private Async Sub QueryValues()
        If Not _active OrElse _project.IsDisposed OrElse _cancellation IsNot Nothing Then Return
        Dim choice = TryCast(_blocks.SelectedItem, BlockT3Dialog.Choice)
        Dim field = TryCast(_fields.SelectedItem, BlockFieldDef)
        If choice Is Nothing OrElse field Is Nothing Then Return
        ' Only the latest query survives; an earlier one sees its token cancelled.
        _valuesCancellation?.Cancel()
        Dim cancellation As New CancellationTokenSource()
        _valuesCancellation = cancellation
        _queryValues.IsEnabled = False
        _values.ItemsSource = Nothing
        Localize(_valuesStatus, TextBlock.TextProperty, "BlockFieldFilter", "LoadingValues")
        Try
            Dim snapshot = BlockFieldFilterOperations.Capture(_project, choice.Index, field.Index)
            Dim values = Await Task.Run(Function() BlockFieldFilterOperations.GetValues(snapshot, cancellation.Token, Nothing), cancellation.Token)
            If Not _active OrElse cancellation.IsCancellationRequested Then Return
            _values.ItemsSource = values.Values.Select(Function(value) New ValueChoice With {
                .Value = value,
                .Label = If(value = "", T("EmptyValue"), value)
            }).ToArray()
            ' When GetValues reports truncation, a limited-count message replaces the plain count.
            Localize(_valuesStatus, TextBlock.TextProperty, "BlockFieldFilter", If(values.Truncated, "ValuesLimited", "ValuesCount"), values.Values.Count)
            _values.IsDropDownOpen = values.Values.Count > 0
        Catch ex As OperationCanceledException
        Catch ex As Exception
            If Not cancellation.IsCancellationRequested Then
                Localize(_valuesStatus, TextBlock.TextProperty, "BlockFieldFilter", "Failed", ex.Message)
            End If
        Finally
            ' Only the latest query restores the button, and only if no apply is running and a
            ' field is selected.
            If Equals(_valuesCancellation, cancellation) Then
                _valuesCancellation = Nothing
                _queryValues.IsEnabled = _active AndAlso _cancellation Is Nothing AndAlso _fields.SelectedItem IsNot Nothing
            End If
            cancellation.Dispose()
        End Try
    End Sub

End Class
