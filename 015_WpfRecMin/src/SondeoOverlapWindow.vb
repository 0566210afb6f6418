' Modal dialog that lets the user pick one common boundary value for two overlapping interval rows
' of an imported borehole table. The constructor gets the previous interval's end and the next
' interval's start from SondeoIntervalRepair. It then builds help text, two preset buttons, a
' boundary box and a read-only grid of both source rows. Apply accepts the box only when the text
' parses and lies between those two values, and then sets DialogResult to True. The caller reads
' Boundary afterwards.
Imports System.Windows
Imports System.Windows.Controls
Imports GalvaRo
Imports GalvaRo.Blocks
Imports GalvaRo.Boreholes

Public NotInheritable Class SondeoOverlapWindow
  Inherits ParameterWindow

  ''' <summary>
  ''' Grid item: Row is the row number reported by the issue, and Values holds the raw cells of that
  ''' row, bound by index to the header columns.
  ''' </summary>
  Public Class SourceRow
    Public Property Row As Integer
    Public Property Values As String()
  End Class

  Private ReadOnly _boundaryBox As New TextBox() With {
    .MinWidth = 140, .Margin = New Thickness(4), .Padding = New Thickness(5)
  }
  Private ReadOnly _error As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(4)}
  Private ReadOnly _rows As New DataGrid() With {
    .IsReadOnly = True,
    .AutoGenerateColumns = False,
    .CanUserAddRows = False,
    .CanUserDeleteRows = False,
    .HeadersVisibility = DataGridHeadersVisibility.Column,
    .MinHeight = 100,
    .EnableRowVirtualization = True
  }
  Private ReadOnly _apply As New Button()
  Private ReadOnly _cancelButton As New Button()
  Private ReadOnly _useNext As New Button()
  Private ReadOnly _usePrevious As New Button()

  ''' <summary>
  ''' Reparses the box text on every read without checking whether parsing succeeded. After a True
  ''' dialog result, the text has already passed the range check in the Apply handler.
  ''' </summary>
  Public ReadOnly Property Boundary As Double
    Get
      Dim value As Double
      BlockTableImport.Number(_boundaryBox.Text, value)
      Return value
    End Get
  End Property

  Public Sub New(file As SondeoImportFile, issue As SondeoImportIssue)
    Dim pair = SondeoIntervalRepair.Read(file, issue)
    ' If no pair can be read, the overlap cannot be repaired here, so construction fails before
    ' any UI is built.
    If pair Is Nothing Then Throw New ArgumentException("OverlapNotRepairable")
    BuildModernWorkspace(file, issue, pair.PreviousTo, pair.NextFrom)
  End Sub

  Private Sub BuildModernWorkspace(file As SondeoImportFile, issue As SondeoImportIssue, previousTo As Double, nextFrom As Double)
    UseRecMinDialogStyle()
    FontSize = 13
    Title = SondeoTableImportDialog.T("ResolveOverlap")
    ' Each size is capped at the work area minus 36 pixels. On a work area 1024 pixels wide, Width
    ' becomes 988 and MinWidth stays 880.
    Width = Math.Min(1100, SystemParameters.WorkArea.Width - 36)
    Height = Math.Min(740, SystemParameters.WorkArea.Height - 36)
    MinWidth = Math.Min(880, SystemParameters.WorkArea.Width - 36)
    MinHeight = Math.Min(640, SystemParameters.WorkArea.Height - 36)
    MaxHeight = SystemParameters.WorkArea.Height - 36
    WindowStartupLocation = WindowStartupLocation.CenterOwner
    ShowInTaskbar = False

    Dim root As New DockPanel()
    Dim help = DialogCard(New TextBlock With {.Text = SondeoTableImportDialog.T("OverlapHelp", issue.Hole, SondeoTableImportDialog.T(file.Kind.ToString), issue.RelatedRow, issue.Row), .TextWrapping = TextWrapping.Wrap}, 14)
    help.Margin = New Thickness(0, 0, 0, 14)
    DockPanel.SetDock(help, Dock.Top)
    root.Children.Add(help)

    Dim intervalGrid As New Grid()
    intervalGrid.ColumnDefinitions.Add(New ColumnDefinition())
    intervalGrid.ColumnDefinitions.Add(New ColumnDefinition() With {.Width = New GridLength(230)})
    Dim fromBlock As New StackPanel() With {.Margin = New Thickness(0, 0, 18, 0)}
    fromBlock.Children.Add(New TextBlock With {.Text = SondeoTableImportDialog.T("BoundaryHelp", nextFrom, previousTo), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 0, 0, 12)})
    Dim presets As New WrapPanel()
    ' Each tuple pairs a preset button with the Double it writes and its text key. The handler
    ' captures this iteration's value, so each button writes its own value.
    For Each preset In {(_useNext, nextFrom, "UseNextStart"), (_usePrevious, previousTo, "UsePreviousEnd")}
      Dim button = preset.Item1
      Dim valueText = preset.Item2
      button.Content = SondeoTableImportDialog.T(preset.Item3, valueText)
      button.Margin = New Thickness(0, 0, 8, 8)
      AddHandler button.Click, Sub() _boundaryBox.Text = valueText.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
      presets.Children.Add(button)
    Next
    fromBlock.Children.Add(presets)
    intervalGrid.Children.Add(fromBlock)
    ' The box starts at the next interval's start. The R format with the invariant culture writes
    ' the Double exactly, whatever the user's culture.
    _boundaryBox.Text = nextFrom.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
    _boundaryBox.MinWidth = 0
    _boundaryBox.Margin = New Thickness(0)
    Dim toBlock = WorkspaceField("SondeoTableImport", "CommonBoundary", _boundaryBox)
    Grid.SetColumn(toBlock, 1)
    intervalGrid.Children.Add(toBlock)
    Dim intervalCard = WorkspaceCard("Correction", intervalGrid, "SondeoToolsWorkspace")
    intervalCard.Margin = New Thickness(0, 14, 0, 0)
    ' Docking order matters here: help is docked to the top and the correction card to the bottom,
    ' so the rows card, added last, fills the middle.
    DockPanel.SetDock(intervalCard, Dock.Bottom)
    root.Children.Add(intervalCard)

    _rows.Columns.Add(New DataGridTextColumn() With {.Header = SondeoTableImportDialog.T("Row"), .Binding = New System.Windows.Data.Binding("Row"), .MinWidth = 70})
    For c = 0 To file.Table.Headers.Length - 1
      _rows.Columns.Add(New DataGridTextColumn() With {.Header = file.Table.Headers(c), .Binding = New System.Windows.Data.Binding("Values[" & c & "]"), .MinWidth = 110})
    Next

    ' Issue row numbers minus FirstDataRow give the index into the data rows. With FirstDataRow 2
    ' and Row 5, the cells come from Rows(3). RelatedRow is shown first.
    _rows.ItemsSource = {
      New SourceRow With {.Row = issue.RelatedRow, .Values = file.Table.Rows(issue.RelatedRow - file.FirstDataRow)},
      New SourceRow With {.Row = issue.Row, .Values = file.Table.Rows(issue.Row - file.FirstDataRow)}
    }
    root.Children.Add(WorkspaceCard("SourceRows", _rows, "SondeoToolsWorkspace"))

    Dim bottom As New DockPanel() With {.Margin = New Thickness(0, 16, 0, 0)}
    Dim buttonBox As New WrapPanel() With {.HorizontalAlignment = HorizontalAlignment.Right, .VerticalAlignment = VerticalAlignment.Center}
    _apply.Content = SondeoTableImportDialog.T("ApplyCorrection")
    _apply.IsDefault = True
    _cancelButton.Content = SondeoTableImportDialog.T("Cancel")
    _cancelButton.IsCancel = True
    For Each button In {_cancelButton, _apply}
      button.MinWidth = 110
      button.Margin = New Thickness(8, 0, 0, 0)
      buttonBox.Children.Add(button)
    Next
    AddHandler _apply.Click, Sub()
                               Dim parsed As Double
                               ' Rejects text that does not parse and values outside nextFrom to
                               ' previousTo inclusive, shows the error and leaves the dialog open.
                               ' With nextFrom 10 and previousTo 12, both 11 and 12 pass, but 9.5
                               ' fails.
                               If Not BlockTableImport.Number(_boundaryBox.Text, parsed) OrElse parsed < nextFrom OrElse parsed > previousTo Then
                                 _error.Text = SondeoTableImportDialog.T("InvalidBoundary")
                                 Return
                               End If
                               DialogResult = True
                             End Sub
    AddHandler _cancelButton.Click, Sub() DialogResult = False
    SetPrimaryAction(_apply)
    DockPanel.SetDock(buttonBox, Dock.Right)
    bottom.Children.Add(buttonBox)
    _error.Margin = New Thickness(0, 0, 14, 0)
    ' The feedback scroller fills the space left of the buttons and is capped at 70 pixels, so a
    ' long error cannot make the bottom bar taller.
    Dim feedback As ScrollViewer = ParameterWindow.WorkspaceScroll(_error)
    feedback.MaxHeight = 70
    bottom.Children.Add(feedback)

    Content = WorkspaceShell("OverlapIntro", root, bottom, "SondeoToolsWorkspace")
  End Sub
End Class
