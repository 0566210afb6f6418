' Shows recovery versions in a read-only grid and reports the user's choice through the Recover
' and Discard flags and the SelectedVersions array, which the caller reads after the window
' closes. The constructor builds the whole layout. The hint is docked at the top and the buttons
' at the bottom, and the grid fills the remaining space. Recover and Discard are enabled only
' while at least one row is selected. Logs opens the recovery store's root folder and leaves the
' window open. Later simply closes, so both flags stay False.
Imports System.Diagnostics
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media

Friend Class RecoveryVersionsDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Extended selection lets the user pick several versions at once, and SelectedVersions returns
    ''' all of them.
    ''' </summary>
    Private ReadOnly _grid As New DataGrid With {
        .AutoGenerateColumns = False,
        .IsReadOnly = True,
        .CanUserAddRows = False,
        .SelectionMode = DataGridSelectionMode.Extended,
        .EnableRowVirtualization = True,
        .Margin = New Thickness(0, 12, 0, 12)
    }

    ''' <summary>
    ''' Set to True only by the Recover button. If the window is closed through Later or the title
    ''' bar, both flags stay False.
    ''' </summary>
    Public Property Recover As Boolean
    Public Property Discard As Boolean

    ''' <summary>
    ''' Read live from the grid on each access rather than stored, so it reflects the selection at
    ''' the moment the caller asks.
    ''' </summary>
    Public ReadOnly Property SelectedVersions As RMFreeCore.Common.RecoveryVersion()
        Get
            Return _grid.SelectedItems.OfType(Of RMFreeCore.Common.RecoveryVersion)().ToArray()
        End Get
    End Property

    Public Sub New(versions As IReadOnlyList(Of RMFreeCore.Common.RecoveryVersion), unexpected As Boolean, dark As Boolean)
        Title = MainWindow.RecoveryText("Title")
        Width = 900
        Height = 530
        MinWidth = 620
        MinHeight = 350
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ' Placed in the window's resources so that any lookup of these keys from inside this
        ' window resolves to the dark or light colours.
        Resources("AppBackgroundBrush") = New SolidColorBrush(If(dark, Color.FromRgb(32, 34, 37), Colors.WhiteSmoke))
        Resources("AppForegroundBrush") = New SolidColorBrush(If(dark, Colors.WhiteSmoke, Colors.Black))
        Dim root As New DockPanel With {
            .Margin = New Thickness(20)
        }
        Dim hint = New TextBlock With {
            .Text = MainWindow.RecoveryText(If(unexpected, "Unexpected", "Hint")),
            .TextWrapping = TextWrapping.Wrap
        }
        ' The hint and the button row are added before the grid. This makes the grid, added last,
        ' fill the leftover space, because DockPanel fills its last child by default.
        DockPanel.SetDock(hint, Dock.Top)
        root.Children.Add(hint)
        Dim actions = New StackPanel With {
            .Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right
        }
        ' VB declares a fresh loop variable on each iteration, so every click handler captures its
        ' own action key.
        For Each action As String In {"Logs", "Discard", "Later", "Recover"}
            Dim actionButton = New Button With {
                .Content = MainWindow.RecoveryText(action),
                .Margin = New Thickness(6, 0, 0, 0),
                .Padding = New Thickness(12, 6, 12, 6)
            }
            If action = "Recover" OrElse action = "Discard" Then
                ' The initial state comes from the list size: an empty list leaves both buttons
                ' disabled, and no row is ever selected. Afterwards, SelectionChanged keeps the
                ' state in step with the grid.
                actionButton.IsEnabled = versions.Count > 0
                AddHandler _grid.SelectionChanged, Sub() actionButton.IsEnabled = _grid.SelectedItems.Count > 0
            End If
            ' Logs returns without closing, and Discard closes only after confirmation. Recover
            ' and Later fall through to Close; Later matches no case, so no flag is set.
            AddHandler actionButton.Click, Sub()
                                               Select Case action
                                                   Case "Logs"
                                                       Try
                                                           ' UseShellExecute lets a folder path open in the
                                                           ' shell's file browser. Any failure is shown in a
                                                           ' message box instead of escaping the handler.
                                                           Process.Start(New ProcessStartInfo(RMFreeCore.Common.RecoveryStore.Current.Root) With {.UseShellExecute = True})
                                                       Catch ex As Exception
                                                           MessageBox.Show(Me, ex.Message, Title)
                                                       End Try
                                                       Return
                                                   Case "Discard"
                                                       If MessageBox.Show(Me, MainWindow.RecoveryText("ConfirmDiscard"), Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                                                           Discard = True
                                                       Else
                                                           ' Answering No leaves the dialog open with Discard
                                                           ' still False.
                                                           Return
                                                       End If
                                                   Case "Recover"
                                                       Recover = True
                                               End Select
                                               Close()
                                           End Sub
            actions.Children.Add(actionButton)
        Next
        DockPanel.SetDock(actions, Dock.Bottom)
        root.Children.Add(actions)
        ' Each tuple holds a bound property path, a localization key for the header, and a star
        ' weight. The weights 2.0, 1.1 and 2.5 total 5.6, so the Name column gets about 36% of the
        ' width.
        For Each column In {("Name", "Project", 2.0), ("DisplayTime", "Date", 1.1), ("OriginalPath", "Original", 2.5)}
            _grid.Columns.Add(New DataGridTextColumn With {
                .Header = MainWindow.RecoveryText(column.Item2),
                .Binding = New Binding(column.Item1),
                .Width = New DataGridLength(column.Item3, DataGridLengthUnitType.Star)
            })
        Next
        _grid.ItemsSource = versions
        ' Preselecting the first row means a plain Recover acts on the first listed version
        ' without the user having to click a row.
        If versions.Count > 0 Then
            _grid.SelectedIndex = 0
        End If
        root.Children.Add(_grid)
        Content = root
    End Sub
End Class
