' Builds a read-only WPF window that shows an economic mining box result as two tables and exports
' them as CSV. The Tables function turns the report's result into a per-box DataTable and a totals
' DataTable. The constructor builds both tables once, then stacks header texts, buttons and two
' DataGrids in a DockPanel. The same two tables feed both the grids and ExportTables. Column
' headers come from localized keys joined by " · ", and the grid, its formatter and its layout
' depend on that separator.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

''' <summary>Datos calculados del reporte de casetones económicos.</summary>
Public Class EconomicMiningReport
    Public Property SourceName As String
    Public Property GradeField As String
    Public Property Cutoff As Double
    Public Property Options As GalvaRo.Blocks.EconomicBoxOptions
    Public Property Result As GalvaRo.Blocks.EconomicMiningBoxResult
    ''' <summary>
    ''' When Nothing, the window skips the destination line. The database counts below are shown
    ''' only when DatabaseSaved is True.
    ''' </summary>
    Public Property DestinationField As String
    Public Property DatabaseSaved As Boolean
    Public Property DatabaseInserted As Integer
    Public Property DatabaseUpdated As Integer
End Class

''' <summary>Muestra las tablas de casetones y sus resúmenes. Solo visualiza.</summary>
Public Class EconomicMiningReportWindow
    Inherits ParameterWindow

    Private Shared Function T(key As String, ParamArray args As Object()) As String
        Return EconomicBlockDialog.T(key, args) 'NOSONAR
    End Function

    ''' <summary>
    ''' Built once in the constructor and kept so that the export writes the same data the grids
    ''' show.
    ''' </summary>
    Private ReadOnly _boxes As DataTable
    Private ReadOnly _totals As DataTable

    ''' <summary>
    ''' Returns the boxes table at index 0 and the totals table at index 1, and the constructor
    ''' depends on that order. Each box row holds 20 values: the ID, four tonnes/grade pairs, the
    ''' covered count, four block counts and six geometry values. These must match the column order
    ''' exactly, because Rows.Add assigns values by position.
    ''' </summary>
    Public Shared Function Tables(report As EconomicMiningReport) As DataTable() 'NOSONAR
        Dim boxes As New DataTable("Boxes")
        Dim totals As New DataTable("Totals")
        boxes.Columns.Add(T("MiningID"), GetType(Integer))
        For Each bucket In {"MiningTotal", "MiningGrouped", "MiningExisting", "MiningFictitious"}
            boxes.Columns.Add(T(bucket) & " · " & T("MiningTonnes"), GetType(Double))
            boxes.Columns.Add(T(bucket) & " · " & T("MiningGrade"), GetType(Double))
        Next
        boxes.Columns.Add(T("MiningCovered"), GetType(Long))
        ' Block counts use a different bucket order from the tonnes/grade pairs above (Total comes
        ' last), and the row loop below repeats that order.
        For Each bucket In {"MiningGrouped", "MiningExisting", "MiningFictitious", "MiningTotal"}
            boxes.Columns.Add(T(bucket) & " · " & T("MiningBlocks"), GetType(Long))
        Next
        For Each header In {"MiningX", "MiningY", "MiningZ", "MiningDX", "MiningDY", "MiningDZ"}
            boxes.Columns.Add(T(header), GetType(Double))
        Next
        For Each box In report.Result.Boxes
            Dim row As New List(Of Object) From {box.Number}
            For Each b In {box.Total, box.Grouped, box.ExistingDilution, box.FictitiousDilution}
                row.AddRange({b.Tonnes, b.Grade})
            Next
            row.Add(box.CoveredGroupedBlocks)
            For Each b In {box.Grouped, box.ExistingDilution, box.FictitiousDilution, box.Total}
                row.Add(b.Blocks)
            Next
            ' Position is the box's minimum corner, and sizes are extents. For example, a minimum
            ' X of 100 and a maximum X of 125 give X = 100 and DX = 25.
            row.AddRange({box.Minimum.X, box.Minimum.Y, box.Minimum.Z, box.Maximum.X - box.Minimum.X,
                          box.Maximum.Y - box.Minimum.Y, box.Maximum.Z - box.Minimum.Z})
            boxes.Rows.Add(row.ToArray)
        Next
        totals.Columns.Add(T("MiningComponent"), GetType(String))
        totals.Columns.Add(T("MiningBlocks"), GetType(Long))
        totals.Columns.Add(T("MiningTonnes"), GetType(Double))
        totals.Columns.Add(T("MiningGrade"), GetType(Double))
        Dim result = report.Result
        ' Five summary rows, each holding a localized component name plus its blocks, tonnes and
        ' grade. UncoveredGrouped appears only here, not in the per-box table.
        For Each b In {Tuple.Create("MiningGrouped", result.Grouped),
                       Tuple.Create("MiningExisting", result.ExistingDilution),
                       Tuple.Create("MiningFictitious", result.FictitiousDilution),
                       Tuple.Create("MiningTotal", result.Total),
                       Tuple.Create("MiningUncovered", result.UncoveredGrouped)}
            totals.Rows.Add(T(b.Item1), b.Item2.Blocks, b.Item2.Tonnes, b.Item2.Grade)
        Next
        Return {boxes, totals}
    End Function

    Public Sub New(report As EconomicMiningReport)
        Title = T("MiningReport")
        UseRecMinDialogStyle()
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ' Caps the size at 1400×900 but keeps a 40-pixel margin inside the work area. A 1366-wide
        ' work area gives a width of 1326.
        Width = Math.Min(1400, SystemParameters.WorkArea.Width - 40)
        Height = Math.Min(900, SystemParameters.WorkArea.Height - 40)
        ' The minimum never exceeds the chosen size, so small screens don't get a MinWidth larger
        ' than Width.
        MinWidth = Math.Min(680, Width)
        MinHeight = Math.Min(500, Height)
        ShowInTaskbar = False
        Dim reportTables = Tables(report)
        _boxes = reportTables(0)
        _totals = reportTables(1)
        Dim root As New DockPanel With {.Margin = New Thickness(20)}
        Dim header As New StackPanel
        header.Children.Add(New TextBlock With {
            .Text = T("MiningReportHeader", report.SourceName, report.GradeField, report.Cutoff, report.Result.LevelHeight, report.Result.LevelOriginZ),
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 8, 0, 8)
        })
        header.Children.Add(New TextBlock With {
            .Text = T("MiningFinished", report.Result.Boxes.Count, report.Result.CoveredGroupedBlocks,
                       report.Result.GroupedBlocks, report.Result.Total.Tonnes, report.Result.Total.Grade),
            .TextWrapping = TextWrapping.Wrap
        })
        If report.Result.FinalSizesOptimized Then
            header.Children.Add(New TextBlock With {
                .Text = T("MiningOptimized", report.Result.OptimizationSteps),
                .TextWrapping = TextWrapping.Wrap
            })
        End If
        ' The search-limited note is appended on a new line in the same text block, and only when
        ' the result reports SearchLimited.
        header.Children.Add(New TextBlock With {
            .Text = T("MiningAccountingHint") & If(report.Result.SearchLimited, Environment.NewLine & T("MiningSearchLimited"), ""),
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 6, 0, 12)
        })
        If report.DestinationField IsNot Nothing Then
            header.Children.Add(New TextBlock With {
                .Text = T("MiningDestinationReport", report.DestinationField) &
                        If(report.DatabaseSaved, " · " & T("MiningDatabaseSaved", report.DatabaseUpdated, report.DatabaseInserted, 0), ""),
                .TextWrapping = TextWrapping.Wrap,
                .Margin = New Thickness(0, 0, 0, 8)
            })
        End If
        ' Header docks top and buttons dock bottom. The tables panel is added last, so it fills
        ' the remaining space.
        DockPanel.SetDock(header, Dock.Top)
        root.Children.Add(header)
        Dim buttons As New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 12, 0, 0)}
        Dim quit As New Button With {.Content = T("MiningExport"), .Margin = New Thickness(3), .Padding = New Thickness(12, 8, 12, 8)}
        Dim changes As New Button With {.Content = T("Close"), .Margin = New Thickness(3), .Padding = New Thickness(12, 8, 12, 8)}
        buttons.Children.Add(quit)
        buttons.Children.Add(changes)
        ModelingHelpDialog.Attach(Me, buttons, "EconomicBoxes")
        ' The button stored in changes closes the window, and quit runs the CSV export.
        AddHandler changes.Click, Sub() Close()
        AddHandler quit.Click, Sub() ExportTables()
        DockPanel.SetDock(buttons, Dock.Bottom)
        root.Children.Add(buttons)
        Dim tablesPanel As New Grid
        ' Row 0 (star) holds the boxes grid, which takes the default row. Row 1 holds the totals
        ' title. Row 2 gives the totals grid a fixed 190 pixels.
        tablesPanel.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(1, GridUnitType.Star)})
        tablesPanel.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
        tablesPanel.RowDefinitions.Add(New RowDefinition With {.Height = New GridLength(190)})
        tablesPanel.Children.Add(TableGrid(_boxes))
        Dim totalTitle As New TextBlock With {
            .Text = T("MiningTotals"), .FontSize = 16, .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 12, 0, 6)}
        Grid.SetRow(totalTitle, 1)
        tablesPanel.Children.Add(totalTitle)
        Dim totalGrid = TableGrid(_totals)
        Grid.SetRow(totalGrid, 2)
        tablesPanel.Children.Add(totalGrid)
        root.Children.Add(tablesPanel)
        Content = root
    End Sub

    ''' <summary>
    ''' Binds to the table's DefaultView, so sorting in the grid reorders only the view. The export
    ''' still writes rows in table order.
    ''' </summary>
    Private Shared Function TableGrid(table As DataTable) As DataGrid
        Dim grid As New DataGrid With {
            .ItemsSource = table.DefaultView, .IsReadOnly = True, .CanUserAddRows = False,
            .CanUserDeleteRows = False, .AutoGenerateColumns = True, .HeadersVisibility = DataGridHeadersVisibility.Column,
            .MinRowHeight = 27, .EnableRowVirtualization = True, .EnableColumnVirtualization = True}
        grid.SetResourceReference(Control.BackgroundProperty, "ParameterInputBrush")
        grid.SetResourceReference(Control.ForegroundProperty, "AppForegroundBrush")
        AddHandler grid.AutoGeneratingColumn, Sub(sender, e)
                                                  Dim textColumn = TryCast(e.Column, DataGridTextColumn)
                                                  If textColumn IsNot Nothing AndAlso TypeOf textColumn.Binding Is Binding Then
                                                      Dim binding = CType(textColumn.Binding, Binding)
                                                      ' Double columns whose name ends with the grade
                                                      ' label get G8, which keeps up to eight significant
                                                      ' digits. Other doubles get N3, with three decimals
                                                      ' and digit grouping. Integer and Long columns get
                                                      ' N0. EndsWith matches both "Total · Grade" in the
                                                      ' boxes table and the bare "Grade" in the totals
                                                      ' table.
                                                      binding.StringFormat = If(e.PropertyType Is GetType(Double),
                                                            If(e.PropertyName.EndsWith(T("MiningGrade")), "G8", "N3"),
                                                            If(e.PropertyType Is GetType(Long) OrElse e.PropertyType Is GetType(Integer), "N0", Nothing))
                                                  End If
                                                  ' Splitting on " · " stacks the bucket over the
                                                  ' measure, so "Total · Tonnes" shows on two header
                                                  ' lines.
                                                  e.Column.Header = New TextBlock With {
                                                      .Text = e.PropertyName.Replace(" · ", Environment.NewLine),
                                                      .TextWrapping = TextWrapping.Wrap,
                                                      .Margin = New Thickness(3)}
                                                  e.Column.Width = New DataGridLength(If(e.PropertyName = T("MiningComponent"), 300,
                                                                                         If(e.PropertyName = T("MiningID"), 80, 120)))
                                                  e.Column.MinWidth = 80
                                              End Sub
        ' Three frozen columns in the boxes grid keep the ID and the Total tonnes and grade
        ' visible while scrolling. The totals grid freezes only the component name.
        grid.FrozenColumnCount = If(table.TableName = "Boxes", 3, 1)
        Return grid
    End Function

    ''' <summary>
    ''' Writes a semicolon-separated file with a UTF-8 byte-order mark, overwriting any existing
    ''' file. Every field, headers included, is quoted, and embedded quotes are doubled, so a"b
    ''' becomes "a""b". Numbers are written with the current culture, so decimal separators follow
    ''' the user's locale.
    ''' </summary>
    Public Shared Sub WriteCsv(path As String, table As DataTable)
        Dim quote As Func(Of Object, String) =
            Function(value) """" & Convert.ToString(value, CultureInfo.CurrentCulture).Replace("""", """""") & """"
        Using writer As New IO.StreamWriter(path, False, New System.Text.UTF8Encoding(True))
            writer.WriteLine(String.Join(";", table.Columns.Cast(Of DataColumn).Select(Function(c) quote(c.ColumnName))))
            For Each row As DataRow In table.Rows
                writer.WriteLine(String.Join(";", row.ItemArray.Select(quote)))
            Next
        End Using
    End Sub

    Private Sub ExportTables()
        Dim dialog As New Microsoft.Win32.SaveFileDialog With {
            .Filter = "CSV (*.csv)|*.csv",
            .DefaultExt = ".csv",
            .FileName = "Casetones.csv"
        }
        ' Returns without writing anything when the user cancels the dialog.
        If Not dialog.ShowDialog(Me) Then Return
        Try
            WriteCsv(dialog.FileName, _boxes)
            ' The totals file goes next to the chosen file with "_totals" added to its name. For
            ' example, C:\out\Casetones.csv also produces C:\out\Casetones_totals.csv. If this
            ' second write fails, the boxes file has already been written and stays.
            WriteCsv(IO.Path.Combine(IO.Path.GetDirectoryName(dialog.FileName),
                                      IO.Path.GetFileNameWithoutExtension(dialog.FileName) & "_totals.csv"), _totals)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse
            TypeOf ex Is UnauthorizedAccessException
            ' Only I/O and access errors are caught and shown here, and any other exception
            ' propagates.
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        End Try
    End Sub

End Class
