' Shows the result of a pit job: a Windows Forms chart inside a WindowsFormsHost above a read-only
' grid of PitPlotRow rows, with toolbar choices for the left and right axis fields, a bar field
' and a market price. Recalculate parses the market price, rebuilds _rows from the job's snapshot
' and result, binds them to the grid and calls DrawChart, which reads the selected fields by
' reflection. Combo box changes go through RequestChartDraw, which merges them into one deferred
' redraw, while check box toggles redraw at once. The shared PitJob.Changed event keeps the status
' and buttons current through RefreshState. Closing hides the window, applies the saved job, or is
' cancelled, and the Closed handler detaches the event and disposes the chart and its host.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Windows.Forms.Integration
Imports System.Windows.Interop
Imports Microsoft.Win32

Public Class PitResultWindow : Inherits ParameterWindow

    ''' <summary>
    ''' Job whose snapshot, result and status are shown; the Closed handler clears its Window
    ''' reference.
    ''' </summary>
    Private ReadOnly _job As PitJob
    Private ReadOnly _chart As New Chart()
    Private ReadOnly _table As New DataGrid() With {.IsReadOnly = True, .AutoGenerateColumns = False, .CanUserAddRows = False, .Margin = New Thickness(8)}
    Private ReadOnly _left As New ComboBox() With {.Width = 160, .Margin = New Thickness(4)}
    Private ReadOnly _right As New ComboBox() With {.Width = 160, .Margin = New Thickness(4)}
    Private ReadOnly _market As New TextBox() With {.Width = 100, .Margin = New Thickness(4)}
    Private ReadOnly _bars As New ComboBox() With {.Width = 160, .Margin = New Thickness(4)}
    Private ReadOnly _barAxis As New ComboBox() With {.Width = 110, .Margin = New Thickness(4)}
    Private ReadOnly _leftLabels As New CheckBox() With {.Content = PitText.T("LeftValues"), .Margin = New Thickness(8, 4, 8, 4)}
    Private ReadOnly _rightLabels As New CheckBox() With {.Content = PitText.T("RightValues"), .Margin = New Thickness(8, 4, 8, 4)}
    ''' <summary>
    ''' True while a redraw is queued on the dispatcher, so several selection changes in a row cause
    ''' a single DrawChart call.
    ''' </summary>
    Private _drawPending As Boolean
    Private ReadOnly _benefitBars As New CheckBox() With {.Content = PitText.T("ShowBars"), .IsChecked = True, .Margin = New Thickness(8, 4, 8, 4)}
    Private ReadOnly _smooth As New CheckBox() With {.Content = PitText.T("Smooth"), .IsChecked = False, .Margin = New Thickness(8, 4, 8, 4)}
    Private ReadOnly _status As New TextBlock() With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(8)}
    Private ReadOnly _save As New Button() With {.Content = PitText.T("RetrySave"), .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(4)}
    Private ReadOnly _apply As New Button() With {.Content = PitText.T("Apply"), .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(4)}
    ''' <summary>
    ''' Maps PitPlotRow property names to localized headers. The keys drive the grid columns, the
    ''' combo items, the reflection lookups and the CSV column order, so each key must name a
    ''' PitPlotRow property that converts to Double.
    ''' </summary>
    Private ReadOnly _labels As New Dictionary(Of String, String)() From {
        {"Price", PitText.T("Price")},
        {"WasteTonnes", PitText.T("WasteTonnes")},
        {"OreTonnes", PitText.T("OreTonnes")},
        {"Grade", PitText.T("Grade")},
        {"TotalOre", PitText.T("TotalOre")},
        {"TotalGrade", PitText.T("TotalGrade")},
        {"Ratio", PitText.T("Ratio")},
        {"TotalRatio", PitText.T("TotalRatio")},
        {"Income", PitText.T("Income")},
        {"Cost", PitText.T("Cost")},
        {"Benefit", PitText.T("Benefit")},
        {"TotalBenefit", PitText.T("TotalBenefit")},
        {"BenefitPercent", PitText.T("BenefitPercent")},
        {"Metal", PitText.T("Metal")},
        {"TotalMetal", PitText.T("TotalMetal")}}
    ''' <summary>
    ''' Stays Nothing until Recalculate succeeds; DrawChart does nothing while it is Nothing.
    ''' </summary>
    Private _rows As List(Of PitPlotRow)

    Public Sub New(job As PitJob)
        _job = job
        Title = PitText.T("Title") & " · " & job.Project.Nombre & " · " & job.Group.Name
        Width = 1080
        Height = 760
        MinWidth = 750
        MinHeight = 500

        ' Layout del contenido: toolbar arriba, estado y botones abajo y la
        ' grilla con el chart y la tabla ocupando el resto.
        Dim body As New DockPanel()
        ' The check boxes take the window's foreground so their text matches the rest of the
        ' toolbar.
        _benefitBars.Foreground = Me.Foreground
        _smooth.Foreground = Me.Foreground
        _leftLabels.Foreground = Me.Foreground
        _rightLabels.Foreground = Me.Foreground
        Dim toolbar As New WrapPanel() With {.Margin = New Thickness(6)}
        toolbar.Children.Add(New TextBlock() With {.Text = PitText.T("LeftAxis"), .VerticalAlignment = VerticalAlignment.Center})
        toolbar.Children.Add(_left)
        toolbar.Children.Add(New TextBlock() With {.Text = PitText.T("RightAxis"), .VerticalAlignment = VerticalAlignment.Center})
        toolbar.Children.Add(_right)
        toolbar.Children.Add(New TextBlock() With {.Text = PitText.T("Market"), .VerticalAlignment = VerticalAlignment.Center})
        toolbar.Children.Add(_market)
        Dim updateButton As New Button() With {.Content = PitText.T("Update"), .Margin = New Thickness(4), .Padding = New Thickness(8, 3, 8, 3)}
        toolbar.Children.Add(updateButton)
        DockPanel.SetDock(toolbar, Dock.Top)
        body.Children.Add(toolbar)
        toolbar.Children.Add(_benefitBars)
        toolbar.Children.Add(_bars)
        toolbar.Children.Add(_barAxis)
        toolbar.Children.Add(_smooth)
        toolbar.Children.Add(_leftLabels)
        toolbar.Children.Add(_rightLabels)
        _bars.ToolTip = PitText.T("BarsHint")
        ' Index 0 puts the bars on the primary (left) axis and index 1 on the secondary (right)
        ' axis; DrawChart reads SelectedIndex, not the text.
        _barAxis.ItemsSource = {PitText.T("LeftAxis"), PitText.T("RightAxis")}
        _barAxis.SelectedIndex = 0

        Dim footer As New StackPanel()
        footer.Children.Add(_status)
        Dim actions As New WrapPanel() With {.HorizontalAlignment = HorizontalAlignment.Right}
        Dim export As New Button() With {.Content = PitText.T("Export"), .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(4)}
        Dim hideButton As New Button() With {.Content = PitText.T("Hide"), .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(4)}
        Dim discard As New Button() With {.Content = PitText.T("Discard"), .Padding = New Thickness(12, 6, 12, 6), .Margin = New Thickness(4)}
        For Each actionButton In {export, _save, hideButton, discard, _apply}
            actions.Children.Add(actionButton)
        Next
        footer.Children.Add(actions)
        DockPanel.SetDock(footer, Dock.Bottom)
        body.Children.Add(footer)

        Dim plots As New System.Windows.Controls.Grid()
        ' The chart gets three fifths of the remaining height and the table gets two fifths.
        plots.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(3, GridUnitType.Star)})
        plots.RowDefinitions.Add(New RowDefinition() With {.Height = New GridLength(2, GridUnitType.Star)})
        Dim host As New WindowsFormsHost() With {.Child = _chart, .Margin = New Thickness(8)}
        plots.Children.Add(host)
        System.Windows.Controls.Grid.SetRow(_table, 1)
        plots.Children.Add(_table)
        body.Children.Add(plots)
        Content = body
        ' DrawChart and every series refer to this area by the name "Pit".
        _chart.ChartAreas.Add(New ChartArea("Pit"))
        _chart.Legends.Add(New Legend("Legend") With {.Docking = Docking.Bottom, .Alignment = StringAlignment.Center})
        ' The chart colors are set again on load and whenever AppearanceChanged is raised.
        AddHandler Loaded, Sub() ApplyChartTheme()
        AddHandler AppearanceChanged, Sub() ApplyChartTheme()

        Dim area As ChartArea = _chart.ChartAreas(0)
        area.AxisX.Title = PitText.T("Price")
        area.AxisX.IsMarginVisible = True
        area.AxisY.LabelStyle.Format = "N0"
        area.AxisY2.LabelStyle.Format = "N0"
        ' The secondary Y axis is turned on so the right-hand field gets its own scale.
        area.AxisY2.Enabled = AxisEnabled.True
        ' Grilla más clara porque por defecto es muy oscura
        area.AxisX.MajorGrid.LineColor = Color.Gainsboro
        area.AxisY.MajorGrid.LineColor = Color.Gainsboro
        ' Only the primary axis draws grid lines, so two grids do not overlap.
        area.AxisY2.MajorGrid.Enabled = False

        For Each pair In _labels
            ' Grade and TotalGrade show three decimals, Price uses the general format, and every
            ' other column shows one decimal.
            _table.Columns.Add(New DataGridTextColumn() With {.Header = pair.Value, .Binding = New Binding(pair.Key) With {.StringFormat = If(pair.Key.Contains("Grade"), "N3", If(pair.Key = "Price", "G", "N1"))}})
        Next
        For Each combo In {_left, _right, _bars}
            ' Price is left out because it is always the X axis. With Key as the
            ' SelectedValuePath, SelectedValue is the property name that DrawChart looks up.
            combo.ItemsSource = _labels.Where(Function(p) p.Key <> "Price").ToArray()
            combo.DisplayMemberPath = "Value"
            combo.SelectedValuePath = "Key"
        Next
        _left.SelectedValue = "TotalOre"
        _right.SelectedValue = "TotalBenefit"
        _bars.SelectedValue = "BenefitPercent"
        ' The configured price is written in the current culture so that Recalculate's TryParse
        ' with the same culture can read it back.
        _market.Text = job.Configuration.MarketPrice.ToString("G", CultureInfo.CurrentCulture)
        ' A new market price only takes effect in the rows when Update is clicked. The chart title
        ' and the market line, however, read _market.Text on every redraw.
        AddHandler updateButton.Click, Sub() Recalculate()
        For Each combo In {_left, _right, _bars, _barAxis}
            ' The handlers are added after the default selections, so those defaults do not queue
            ' extra redraws.
            AddHandler combo.SelectionChanged, Sub() RequestChartDraw()
        Next
        For Each check In {_leftLabels, _rightLabels}
            AddHandler check.Checked, Sub() DrawChart()
            AddHandler check.Unchecked, Sub() DrawChart()
        Next
        AddHandler _benefitBars.Checked, Sub() DrawChart()
        AddHandler _benefitBars.Unchecked, Sub() DrawChart()
        AddHandler _smooth.Checked, Sub() DrawChart()
        AddHandler _smooth.Unchecked, Sub() DrawChart()
        AddHandler _save.Click, AddressOf OnSaveClick
        AddHandler hideButton.Click, Sub() Hide()
        AddHandler discard.Click, AddressOf OnDiscardClick
        AddHandler _apply.Click, Sub() Close()
        AddHandler export.Click, AddressOf ExportTable
        ' PitJob.Changed is a shared event, so the window must remove its handler on Closed, or
        ' the event keeps a reference to it.
        AddHandler PitJob.Changed, AddressOf RefreshState
        AddHandler Closing, AddressOf OnClosing
        AddHandler Closed,
            Sub()
                RemoveHandler PitJob.Changed, AddressOf RefreshState
                _job.Window = Nothing
                _chart.Dispose()
                host.Dispose()
            End Sub

        ' Runs the status first and then the initial rows and chart.
        RefreshState()
        Recalculate()
    End Sub

    ''' <summary>
    ''' Returns once the chart has been disposed, which can happen when a late AppearanceChanged or
    ''' a queued redraw arrives after Closed.
    ''' </summary>
    Private Sub ApplyChartTheme()
        If _chart.IsDisposed OrElse _chart.ChartAreas.Count = 0 Then Return
        Dim dark As Boolean = GeometryColorPicker.IsDark(Me)
        Dim backColor As Color = If(dark, Color.FromArgb(32, 34, 37), Color.White)
        Dim foreColor As Color = If(dark, Color.WhiteSmoke, Color.Black)
        _chart.BackColor = backColor
        For Each chartArea As ChartArea In _chart.ChartAreas
            chartArea.BackColor = backColor
            For Each chartAxis In {chartArea.AxisX, chartArea.AxisY, chartArea.AxisY2}
                chartAxis.LabelStyle.ForeColor = foreColor
                chartAxis.TitleForeColor = foreColor
                chartAxis.LineColor = foreColor
                chartAxis.MajorTickMark.LineColor = foreColor
                ' This replaces the Gainsboro grid color set in the constructor, using a darker
                ' gray in dark mode.
                chartAxis.MajorGrid.LineColor = If(dark, Color.DimGray, Color.Gainsboro)
            Next
        Next
        For Each chartLegend As Legend In _chart.Legends
            chartLegend.BackColor = backColor
            chartLegend.ForeColor = foreColor
        Next
        For Each chartTitle As Title In _chart.Titles
            chartTitle.ForeColor = foreColor
        Next
        For Each chartSeries In _chart.Series
            chartSeries.LabelForeColor = foreColor
        Next
        ' Invalidate makes the hosted WinForms control repaint with the new colors.
        _chart.Invalidate()
    End Sub

    Private Sub RefreshState()
        _status.Text = _job.Status & If(String.IsNullOrEmpty(_job.HistoryWarning), "", Environment.NewLine & _job.HistoryWarning)
        ' Save and Apply need opposite values of Saved, so at most one of them is enabled, and
        ' neither is enabled while the job runs.
        _save.IsEnabled = Not _job.Running AndAlso Not _job.Saved
        _apply.IsEnabled = _job.Saved AndAlso Not _job.Running
    End Sub

    ''' <summary>
    ''' Returns silently until the job has both a snapshot and a result.
    ''' </summary>
    Private Sub Recalculate()
        If _job.Snapshot Is Nothing OrElse _job.Result Is Nothing Then Return
        Dim market As Double
        ' A price that does not parse, is not finite or is zero or negative leaves the old rows
        ' and chart as they are and only shows a message. A later RefreshState can overwrite that
        ' message.
        If Not Double.TryParse(_market.Text, NumberStyles.Float, CultureInfo.CurrentCulture, market) OrElse Not IsFinite(market) OrElse market <= 0 Then
            _status.Text = PitText.T("PositiveMarket")
            Return
        End If
        ' Build takes the price as Single, so very precise prices are rounded before the rows are
        ' computed.
        _rows = PitPlotRow.Build(_job.Snapshot.Blocks, _job.Result, CSng(market))
        _table.ItemsSource = _rows
        DrawChart()
    End Sub

    Private Sub RequestChartDraw()
        If _drawPending Then Return
        _drawPending = True
        ' The flag is cleared before drawing so a later change can queue a new redraw. The
        ' disposed check covers a window that closed before the callback ran.
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Render, CType(Sub()
                                                                                           _drawPending = False
                                                                                           If Not _chart.IsDisposed Then DrawChart()
                                                                                       End Sub, Action))
    End Sub

    ''' <summary>
    ''' Finds the property by name on every call. A name that is not a PitPlotRow property makes
    ''' GetProperty return Nothing and the call fail.
    ''' </summary>
    Private Shared Function Value(row As PitPlotRow, field As String) As Double
        Return Convert.ToDouble(GetType(PitPlotRow).GetProperty(field).GetValue(row))
    End Function

    ''' <summary>
    ''' Examples: BenefitPercent 12.34 gives "12.3%", 2,500,000 gives "2.5M", -1,500 gives "-1.5K",
    ''' and 0.12345 gives "0.123".
    ''' </summary>
    Private Shared Function ValueLabel(number As Double, field As String) As String
        If field = "BenefitPercent" Then Return number.ToString("0.0", CultureInfo.CurrentCulture) & "%"
        If Math.Abs(number) >= 1000000 Then Return (number / 1000000).ToString("0.0", CultureInfo.CurrentCulture) & "M"
        If Math.Abs(number) >= 1000 Then Return (number / 1000).ToString("0.0", CultureInfo.CurrentCulture) & "K"
        Return number.ToString("0.###", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Removes and rebuilds every series on each call, then resets axis scaling, the title, the
    ''' market line and the colors.
    ''' </summary>
    Private Sub DrawChart()
        If _rows Is Nothing OrElse _left.SelectedValue Is Nothing OrElse _right.SelectedValue Is Nothing Then Return
        _chart.Series.Clear()
        ' The left field is drawn as a steel-blue line on the primary axis and the right field as
        ' an orange line on the secondary axis; Smooth switches both to splines.
        For Each item In {(_left.SelectedValue.ToString(), AxisType.Primary, Color.SteelBlue), (_right.SelectedValue.ToString(), AxisType.Secondary, Color.DarkOrange)}
            Dim lineSeries As New Series(_labels(item.Item1)) With {.ChartArea = "Pit", .ChartType = If(_smooth.IsChecked, SeriesChartType.Spline, SeriesChartType.Line), .BorderWidth = 2, .YAxisType = item.Item2, .Color = item.Item3, .MarkerStyle = MarkerStyle.Circle, .MarkerSize = 5}
            Dim fieldProperty = GetType(PitPlotRow).GetProperty(item.Item1)
            For Each row In _rows
                Dim number As Double = Convert.ToDouble(fieldProperty.GetValue(row))
                Dim index = lineSeries.Points.AddXY(row.Price, number)
                ' Point labels appear only when the check box for that axis is ticked; tooltips
                ' are always set.
                If If(item.Item2 = AxisType.Primary, _leftLabels.IsChecked, _rightLabels.IsChecked) Then lineSeries.Points(index).Label = ValueLabel(number, item.Item1)
                lineSeries.Points(index).ToolTip = row.Price.ToString("G") & " · " & _labels(item.Item1) & ": " & number.ToString("G", CultureInfo.CurrentCulture)
            Next
            ' Series names must be unique in the chart, so when both sides pick the same field the
            ' right-hand series gets a suffix.
            If _chart.Series.Any(Function(s) s.Name = lineSeries.Name) Then lineSeries.Name &= PitText.T("RightSuffix")
            _chart.Series.Add(lineSeries)
        Next
        _chart.ChartAreas(0).AxisY.Title = _labels(_left.SelectedValue.ToString())
        _chart.ChartAreas(0).AxisY2.Title = _labels(_right.SelectedValue.ToString())
        ' Grade and ratio fields need decimals on the axis, while the other fields show whole
        ' numbers with separators.
        _chart.ChartAreas(0).AxisY.LabelStyle.Format = If(_left.SelectedValue.ToString().Contains("Grade") OrElse _left.SelectedValue.ToString().Contains("Ratio"), "0.###", "N0")
        _chart.ChartAreas(0).AxisY2.LabelStyle.Format = If(_right.SelectedValue.ToString().Contains("Grade") OrElse _right.SelectedValue.ToString().Contains("Ratio"), "0.###", "N0")
        ' A Nothing result, from an undetermined check box or no bar field, counts as false in the
        ' If below.
        Dim showBenefitBars As Boolean? = _benefitBars.IsChecked AndAlso _bars.SelectedValue IsNot Nothing
        If showBenefitBars AndAlso _rows.Count > 0 Then
            Dim field = _bars.SelectedValue.ToString()
            Dim barAxis = If(_barAxis.SelectedIndex = 1, AxisType.Secondary, AxisType.Primary)
            Dim axisField = If(barAxis = AxisType.Primary, _left.SelectedValue, _right.SelectedValue).ToString()
            ' The bars are scaled so the tallest one matches the largest absolute value on the
            ' axis they share. For example, if BenefitPercent peaks at 30 and TotalOre at 600,000,
            ' the scale is 20,000, so a 15 bar is drawn at 300,000 but labeled "15.0%".
            Dim barMax As Double = _rows.Max(Function(r) Math.Abs(Value(r, field)))
            Dim axisMax As Double = _rows.Max(Function(r) Math.Abs(Value(r, axisField)))
            ' If the axis field is all zero, the tallest bar reaches 1. If the bar field is all
            ' zero, the scale is 0 and every bar is flat.
            Dim scale As Double = If(barMax > 0, If(axisMax > 0, axisMax, 1) / barMax, 0)
            Dim bars As New Series("Bars") With {.LegendText = _labels(field), .ChartArea = "Pit", .YAxisType = barAxis, .ChartType = SeriesChartType.Column, .Color = Color.SkyBlue}
            ' Each column takes 80% of the space between neighboring points.
            bars("PointWidth") = "0.8"
            For Each row In _rows
                Dim number As Double = Value(row, field)
                Dim index = bars.Points.AddXY(row.Price, number * scale)
                bars.Points(index).Label = ValueLabel(number, field)
                bars.Points(index).ToolTip = row.Price.ToString("G") & " · " & _labels(field) & ": " & number.ToString("G", CultureInfo.CurrentCulture)
            Next
            ' Inserting the bars at position 0 draws them first, so the lines appear on top.
            _chart.Series.Insert(0, bars)
        End If
        Dim area As ChartArea = _chart.ChartAreas("Pit")
        ' Clearing any zoom and setting fixed limits to NaN makes each axis scale itself again to
        ' the new data when RecalculateAxesScale runs.
        For Each chartAxis In {area.AxisX, area.AxisY, area.AxisY2}
            chartAxis.ScaleView.ZoomReset(0)
            chartAxis.Minimum = Double.NaN
            chartAxis.Maximum = Double.NaN
            chartAxis.Interval = Double.NaN
        Next
        area.RecalculateAxesScale()
        _chart.Titles.Clear()
        _chart.Titles.Add(PitText.T("MarketCaption") & _market.Text)
        area.AxisX.StripLines.Clear()
        Dim market As Double
        ' A red vertical line marks the market price, but only when the text parses and falls
        ' within the rows' price range. With StripWidth 0 only the border is drawn.
        If Double.TryParse(_market.Text, NumberStyles.Float, CultureInfo.CurrentCulture, market) AndAlso _rows.Count > 0 AndAlso market >= _rows.Min(Function(r) r.Price) AndAlso market <= _rows.Max(Function(r) r.Price) Then area.AxisX.StripLines.Add(New StripLine() With {.IntervalOffset = market, .StripWidth = 0, .BorderColor = Color.Red, .BorderWidth = 1})
        ' Runs last so the new series labels and the title take the current theme colors.
        ApplyChartTheme()
    End Sub

    ''' <summary>
    ''' Writes the rows as semicolon-separated values in _labels order, using the current culture
    ''' for numbers. Any write error is shown in a message box.
    ''' </summary>
    Private Sub ExportTable(sender As Object, e As RoutedEventArgs)
        Dim dialog As New SaveFileDialog() With {.Filter = "CSV (*.csv)|*.csv", .FileName = PitText.T("ExportPrefix") & _job.Group.Name & ".csv"}
        If dialog.ShowDialog(Me) <> True Then Return
        Try
            ' The semicolon keeps fields apart even where the culture's decimal separator is a
            ' comma.
            Dim lines As New List(Of String) From {String.Join(";", _labels.Values)}
            For Each row In _rows
                lines.Add(String.Join(";", _labels.Keys.Select(Function(k) Convert.ToDouble(GetType(PitPlotRow).GetProperty(k).GetValue(row)).ToString("R", CultureInfo.CurrentCulture))))
            Next
            ' UTF8Encoding(True) starts the file with a byte order mark.
            File.WriteAllLines(dialog.FileName, lines, New UTF8Encoding(True))
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Title)
        End Try
    End Sub

    ''' <summary>
    ''' Apply and Discard both close through this handler.
    ''' </summary>
    Private Sub OnClosing(sender As Object, e As CancelEventArgs)
        ' A running job keeps its window: closing only hides it.
        If _job.Running Then
            e.Cancel = True
            Hide()
        ElseIf Not _job.Dismissed Then
            If Not _job.Saved Then
                ' Sin guardar sólo se oculta.
                e.Cancel = True
                Hide()
            Else
                Try
                    ' A saved job is applied and dismissed when it closes. If that throws, the
                    ' window stays open and shows the error.
                    _job.ApplyAndDismiss()
                Catch ex As Exception
                    _status.Text = ex.Message
                    e.Cancel = True
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' RefreshState runs again after the save finishes so the buttons match the outcome.
    ''' </summary>
    Private Async Sub OnSaveClick(sender As Object, e As RoutedEventArgs)
        Await _job.RetrySaveAsync()
        RefreshState()
    End Sub

    ''' <summary>
    ''' A saved job cannot be discarded. Otherwise the user must confirm, and then the job is
    ''' discarded and the window closes through OnClosing.
    ''' </summary>
    Private Sub OnDiscardClick(sender As Object, e As RoutedEventArgs)
        If _job.Saved Then
            MessageBox.Show(Me, PitText.T("AlreadySaved"), Title)
        ElseIf MessageBox.Show(Me, PitText.T("ConfirmDiscard"), Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
            _job.Discard()
            Close()
        End If
    End Sub

End Class
