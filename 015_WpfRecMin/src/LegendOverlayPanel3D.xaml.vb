' Shows a legend as a floating panel on a parent Canvas, with one colour swatch and label per
' legend item, and lets the user drag it by its header, resize it with a thumb, or close it. A
' LegendOverlayState holds the lasting settings: the 3D size, where 0 means automatic width, a
' normalized 3D position, a lock flag and visibility. Configure reads those settings and builds
' the rows, and it must run first, since most handlers return early while no state is set.
' Dragging, resizing, resetting and closing write back into the same state object. Position is
' kept as a fraction of the free space in the canvas, so the panel keeps its relative place when
' the canvas size changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Globalization
Imports MelviLor.ModeloGeometria

Partial Public Class LegendOverlayPanel3D
    Inherits UserControl

    ''' <summary>
    ''' Shared settings object, read in Configure and updated by the resize, drag and close
    ''' handlers.
    ''' </summary>
    Private _state As LegendOverlayState
    Private _legend As LegendDefinition

    ''' <summary>
    ''' True only between a header press that started a drag and the matching button release, so
    ''' MouseMove ignores plain hovering.
    ''' </summary>
    Private _dragging As Boolean
    ''' <summary>
    ''' Mouse position and Canvas offsets captured at the press; each move is applied as a total
    ''' offset from these rather than step by step.
    ''' </summary>
    Private _dragStartMouse As Point
    Private _dragStartLeft As Double
    Private _dragStartTop As Double

    ''' <summary>
    ''' Raised after the state is marked hidden, and carries the state's legend name, which can
    ''' differ from the displayed title.
    ''' </summary>
    Public Event CloseRequested(sender As LegendOverlayPanel3D, legendName As String)

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property LegendName As String
        Get
            ' Gives an empty string rather than Nothing, both before Configure and when the state
            ' has no name.
            If _state Is Nothing Then Return ""
            Return If(_state.LegendName, "")
        End Get
    End Property

    Public Sub Configure(state As LegendOverlayState, legend As LegendDefinition)
        _state  = state
        ' A stored size of 0 or less means automatic sizing (NaN), while a positive size is
        ' clamped into the control's MinWidth..MaxWidth range.
        If state.Width3D > 0 Then
            Width = Math.Max(MinWidth, Math.Min(MaxWidth, state.Width3D))
        Else
            Width = Double.NaN
        End If
        If state.Height3D > 0 Then
            Height = Math.Max(MinHeight, Math.Min(MaxHeight, state.Height3D))
        Else
            Height = Double.NaN
        End If
        _legend = legend

        ' Prefer the name from the legend definition.
        If legend IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(legend.Name) Then
            txtTitle.Text = legend.Name
        ElseIf state IsNot Nothing Then
            txtTitle.Text = If(state.LegendName, "")
        Else
            txtTitle.Text = ""
        End If

        BuildLegendItems()

        ' Only an automatic width is fitted to the content, so a size the user dragged to is kept
        ' as it is.
        If state.Width3D <= 0 Then AdjustWidthToContent()
    End Sub

    Private Sub ResizeThumb_DragDelta(sender As Object, e As Primitives.DragDeltaEventArgs)
        If _state Is Nothing Then Return

        ' A NaN Width means automatic sizing, so the rendered size is the starting point for the
        ' drag.
        Dim currentWidth  As Double = If(Double.IsNaN(Width), ActualWidth, Width)
        Dim currentHeight As Double = If(Double.IsNaN(Height), ActualHeight, Height)
        ' Clamps in order: first at least MinWidth, then no larger than the parent, then no larger
        ' than MaxWidth. A parent narrower than MinWidth therefore wins over MinWidth.
        Dim newWidth  As Double = Math.Max(MinWidth, currentWidth + e.HorizontalChange)
        Dim newHeight As Double = Math.Max(MinHeight, currentHeight + e.VerticalChange)

        Dim parentElement As FrameworkElement = TryCast(Parent, FrameworkElement)
        If parentElement IsNot Nothing Then
            If parentElement.ActualWidth > 0 Then newWidth = Math.Min(newWidth, parentElement.ActualWidth)
            If parentElement.ActualHeight > 0 Then newHeight = Math.Min(newHeight, parentElement.ActualHeight)
        End If

        newWidth  = Math.Min(newWidth, MaxWidth)
        newHeight = Math.Min(newHeight, MaxHeight)
        Width = newWidth
        Height = newHeight
        ' Saving the size makes the next Configure restore it instead of fitting to content.
        _state.Width3D = newWidth
        _state.Height3D = newHeight
        KeepInsideParent()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A double-click on the resize thumb returns to automatic sizing. Storing 0 marks this for
    ''' later Configure calls, and UpdateLayout runs before the width is refitted so the actual
    ''' sizes are current.
    ''' </summary>
    Private Sub ResizeThumb_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If _state Is Nothing Then Return

        _state.Width3D = 0.0
        _state.Height3D = 0.0
        Width = Double.NaN
        Height = Double.NaN
        UpdateLayout()
        AdjustWidthToContent()
        KeepInsideParent()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Moves the panel back inside the canvas after a size change. When the panel is larger than
    ''' the canvas, the limit is 0 and the panel is pinned to the top-left corner.
    ''' </summary>
    Private Sub KeepInsideParent()
        Dim parentCanvas As Canvas = TryCast(Parent, Canvas)
        If parentCanvas Is Nothing Then Return

        Dim currentLeft As Double = Canvas.GetLeft(Me)
        Dim currentTop  As Double = Canvas.GetTop(Me)
        If Double.IsNaN(currentLeft) Then currentLeft = 0.0
        If Double.IsNaN(currentTop) Then currentTop = 0.0

        Dim maxLeft As Double = Math.Max(0.0, parentCanvas.ActualWidth - ActualWidth)
        Dim maxTop  As Double = Math.Max(0.0, parentCanvas.ActualHeight - ActualHeight)
        Canvas.SetLeft(Me, Math.Max(0.0, Math.Min(currentLeft, maxLeft)))
        Canvas.SetTop(Me,  Math.Max(0.0, Math.Min(currentTop,  maxTop)))
    End Sub

    ''' <summary>
    ''' Turns the stored fractions back into Canvas offsets. For example, with a canvas 800 wide and
    ''' a panel 200 wide, X = 0.25 gives Left = 0.25 * 600 = 150.
    ''' </summary>
    Public Sub ApplyStoredPosition()
        If _state Is Nothing Then Return

        Dim parentCanvas As Canvas = TryCast(Parent, Canvas)
        If parentCanvas Is Nothing Then Return

        Dim panelWidth As Double = Math.Max(0.0, parentCanvas.ActualWidth - ActualWidth)
        Dim panelHeight As Double = Math.Max(0.0, parentCanvas.ActualHeight - ActualHeight)
        Dim left As Double = Clamp(_state.Position3DX, 0.0, 1.0) * panelWidth
        Dim top  As Double = Clamp(_state.Position3DY, 0.0, 1.0) * panelHeight

        Canvas.SetLeft(Me, left)
        Canvas.SetTop(Me, top)
    End Sub

    Private Sub BuildLegendItems()
        itemsPanel.Children.Clear()

        ' A missing definition and an empty item list both show a single "-" row instead of
        ' swatches.
        If _legend Is Nothing Then
            AddInformationRow("-")
            Return
        End If

        If _legend.Items Is Nothing OrElse _legend.Items.Count = 0 Then
            AddInformationRow("-")
            Return
        End If

        If _legend.IsNumeric Then
            BuildNumericLegendItems()
        Else
            BuildAlphanumericLegendItems()
        End If
    End Sub

    ''' <summary>
    ''' Clears the width so the content can be measured with unlimited space. The width then becomes
    ''' the wider of the title plus header padding and the item rows.
    ''' </summary>
    Private Sub AdjustWidthToContent()
        Width = Double.NaN

        Dim availableSize As New Size(Double.PositiveInfinity, Double.PositiveInfinity)
        txtTitle.Measure(availableSize)
        itemsPanel.Measure(availableSize)

        Const horizontalPadding As Double = 12.0
        Const headerHorizontalPadding As Double = 26.0
        Dim titleWidth As Double = txtTitle.DesiredSize.Width + headerHorizontalPadding + horizontalPadding
        Dim contentWidth As Double = itemsPanel.DesiredSize.Width
        ' When the items would stand taller than 380, the system vertical scroll bar width is
        ' added so the labels are not covered by it.
        If itemsPanel.DesiredSize.Height > 380.0 Then
            contentWidth += SystemParameters.VerticalScrollBarWidth
        End If

        Dim requestedWidth As Double = Math.Max(titleWidth, contentWidth)
        Width = Clamp(requestedWidth, MinWidth, MaxWidth)

        InvalidateMeasure()
        InvalidateArrange()
        UpdateLayout()

        ' The stored position is applied later, at Loaded priority, so it uses the ActualWidth
        ' that results from the new width.
        Dispatcher.BeginInvoke(DispatcherPriority.Loaded,
            CType(Sub()
                      ApplyStoredPosition()
                  End Sub, Action))
    End Sub

    ''' <summary>
    ''' Rows run from the highest MinValue down, and each label spans up to the next higher
    ''' threshold. For example, minima 0, 5 and 10 give "≥ 10", "5 – 10", "0 – 5" and then a
    ''' NullColor row "&lt; 0".
    ''' </summary>
    Private Sub BuildNumericLegendItems()
        Dim sortedItems = _legend.Items _
            .Where(Function(item) item IsNot Nothing) _
            .OrderByDescending(Function(item) item.MinValue) _
            .ToList()

        For i As Integer = 0 To sortedItems.Count - 1
            Dim item = sortedItems(i)
            Dim labelText As String
            If i = 0 Then
                labelText = "≥ " & FormatLegendNumber(item.MinValue.Value)
            Else
                labelText = FormatLegendNumber(item.MinValue.Value) & " – " & FormatLegendNumber(sortedItems(i - 1).MinValue.Value)
            End If
            AddColourRow(item.ColorArgb, labelText)
        Next

        If sortedItems.Count > 0 Then
            AddColourRow(_legend.NullColor, "< " & FormatLegendNumber(sortedItems.Last().MinValue.Value))
        End If
    End Sub

    Private Sub BuildAlphanumericLegendItems()
        ' Text items are shown in the definition's order, with no sorting. A NullColor "-" row
        ' always comes last.
        For Each item In _legend.Items.Where(Function(candidate) candidate IsNot Nothing)
            AddColourRow(item.ColorArgb, If(item.ExactValue, ""))
        Next

        AddColourRow(_legend.NullColor, "-")
    End Sub

    ''' <summary>
    ''' Each row is a two-column grid: a fixed 24-wide column for the bordered swatch and a star
    ''' column for the label, which is cut with an ellipsis when too narrow.
    ''' </summary>
    Private Sub AddColourRow(colorArgb As Integer, label As String)
        Dim row = New Grid With {.MinHeight = 22.0}
        row.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(24.0)})
        row.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(1, GridUnitType.Star)})

        Dim swatch = New Border With {
            .Width = 16.0,
            .Height = 16.0,
            .Margin = New Thickness(1.0, 2.0, 6.0, 2.0),
            .HorizontalAlignment = HorizontalAlignment.Left,
            .VerticalAlignment = VerticalAlignment.Center,
            .BorderBrush = Brushes.Gray,
            .BorderThickness = New Thickness(1.0),
            .Background = New SolidColorBrush(ArgbToMediaColor(colorArgb))
        }
        Grid.SetColumn(swatch, 0)
        row.Children.Add(swatch)

        Dim labelBlock = New TextBlock With {
            .Text = If(label, ""),
            .VerticalAlignment = VerticalAlignment.Center,
            .TextTrimming = TextTrimming.CharacterEllipsis
        }
        ' A resource reference, unlike a fixed brush, keeps the text colour in step if the
        ' AppForegroundBrush resource is replaced.
        labelBlock.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        Grid.SetColumn(labelBlock, 1)
        row.Children.Add(labelBlock)

        itemsPanel.Children.Add(row)
    End Sub

    Private Sub AddInformationRow(text As String)
        Dim infoBlock = New TextBlock With {
            .Text = If(text, ""),
            .Margin = New Thickness(2.0, 3.0, 2.0, 3.0)
        }
        infoBlock.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        itemsPanel.Children.Add(infoBlock)
    End Sub

    Private Sub Header_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' A locked state, or a parent that is not a Canvas, blocks dragging entirely.
        If _state Is Nothing OrElse _state.IsLocked Then Return

        Dim parentCanvas As Canvas = TryCast(Parent, Canvas)
        If parentCanvas Is Nothing Then Return

        _dragging = True
        _dragStartMouse = e.GetPosition(parentCanvas)
        _dragStartLeft = Canvas.GetLeft(Me)
        _dragStartTop = Canvas.GetTop(Me)
        If Double.IsNaN(_dragStartLeft) Then _dragStartLeft = 0.0
        If Double.IsNaN(_dragStartTop) Then _dragStartTop = 0.0
        ' Capturing the mouse on the header keeps MouseMove and the release arriving even when the
        ' pointer leaves the header during a fast drag.
        headerBorder.CaptureMouse()
        e.Handled = True
    End Sub

    Private Sub Header_MouseMove(sender As Object, e As MouseEventArgs)
        If Not _dragging Then Return

        Dim parentCanvas As Canvas = TryCast(Parent, Canvas)
        If parentCanvas Is Nothing Then Return

        Dim currentMouse As Point = e.GetPosition(parentCanvas)
        ' The offset is measured in canvas coordinates, so the panel follows the pointer, and it
        ' is limited so the panel stays fully inside the canvas.
        Dim newLeft As Double = _dragStartLeft + currentMouse.X - _dragStartMouse.X
        Dim newTop  As Double = _dragStartTop  + currentMouse.Y - _dragStartMouse.Y

        Dim maxLeft As Double = Math.Max(0.0, parentCanvas.ActualWidth - ActualWidth)
        Dim maxTop  As Double = Math.Max(0.0, parentCanvas.ActualHeight - ActualHeight)

        newLeft = Clamp(newLeft, 0.0, maxLeft)
        newTop  = Clamp(newTop,  0.0, maxTop)

        Canvas.SetLeft(Me, newLeft)
        Canvas.SetTop(Me, newTop)
        e.Handled = True
    End Sub

    Private Sub Header_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If Not _dragging Then Return

        _dragging = False
        headerBorder.ReleaseMouseCapture()
        ' Only the end of a drag is saved, so intermediate positions never reach the state.
        SaveNormalizedPosition()
        e.Handled = True
    End Sub

    Private Sub SaveNormalizedPosition()
        If _state Is Nothing Then Return

        Dim parentCanvas As Canvas = TryCast(Parent, Canvas)
        If parentCanvas Is Nothing Then Return

        Dim panelWidth  As Double = Math.Max(0.0, parentCanvas.ActualWidth  - ActualWidth)
        Dim panelHeight As Double = Math.Max(0.0, parentCanvas.ActualHeight - ActualHeight)

        Dim left As Double = Canvas.GetLeft(Me)
        Dim top  As Double = Canvas.GetTop(Me)
        If Double.IsNaN(left) Then left = 0.0
        If Double.IsNaN(top) Then top = 0.0

        ' Stores Left divided by the free space, so the value lies in 0..1. When the panel fills
        ' the canvas (free space 0), the value is 0, which avoids a division by zero.
        _state.Position3DX = If(panelWidth  > 0.0, Clamp(left / panelWidth,  0.0, 1.0), 0.0)
        _state.Position3DY = If(panelHeight > 0.0, Clamp(top  / panelHeight, 0.0, 1.0), 0.0)
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As RoutedEventArgs)
        If _state Is Nothing Then Return

        ' The state is marked hidden before the event is raised, so handlers already see Visible3D
        ' as False.
        _state.Visible3D = False
        RaiseEvent CloseRequested(Me, _state.LegendName)
        e.Handled = True
    End Sub

    Private Shared Function FormatLegendNumber(value As Double) As String
        ' G6 keeps at most six significant digits and uses the current culture's decimal
        ' separator, so 1234567 appears as 1.23457E+06.
        Return value.ToString("G6", CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Unpacks a 32-bit value laid out as AARRGGBB. Masking with &amp;HFF after each shift keeps a
    ''' single byte even for negative Integers; for example, &amp;H80FF0000 gives alpha 128 and red
    ''' 255.
    ''' </summary>
    Private Shared Function ArgbToMediaColor(argb As Integer) As Color
        Dim a As Byte = CByte((argb >> 24) And &HFF)
        Dim r As Byte = CByte((argb >> 16) And &HFF)
        Dim g As Byte = CByte((argb >> 8) And &HFF)
        Dim b As Byte = CByte(argb And &HFF)
        Return Color.FromArgb(a, r, g, b)
    End Function

    ''' <summary>
    ''' When minimum is greater than maximum, the minimum wins.
    ''' </summary>
    Private Shared Function Clamp(value As Double, minimum As Double, maximum As Double) As Double
        Return Math.Max(minimum, Math.Min(maximum, value))
    End Function
End Class
