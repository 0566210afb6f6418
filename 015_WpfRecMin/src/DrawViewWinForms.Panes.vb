Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports GarmeRen
Imports MelviLor
Imports WinForms = System.Windows.Forms

' Members the view panes, the slope-rosette guide and the section loft menu call that no other piece holds.
Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl

    Private Function PaneOf(frame As Object) As ViewPane
        Return _viewPanes.FirstOrDefault(Function(pane) pane.Frame Is frame OrElse pane.Host Is frame OrElse pane.Selector Is frame)
    End Function

    ' A click or a wheel turn in a pane makes it the active one.
    Private Sub Pane_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        Dim pane = PaneOf(sender)
        If pane IsNot Nothing Then ActivatePane(pane)
    End Sub

    Private Sub Pane_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        Dim pane = PaneOf(sender)
        If pane IsNot Nothing Then ActivatePane(pane)
    End Sub

    ' The 2D forms take their mouse input outside WPF; the pane under the cursor is activated.
    Private Sub Pane_ViewportInteraction()
        Dim pane = _viewPanes.FirstOrDefault(Function(p) p.Form.Visible AndAlso p.Form.RectangleToScreen(p.Form.ClientRectangle).Contains(WinForms.Control.MousePosition))
        If pane IsNot Nothing Then ActivatePane(pane)
    End Sub

    Private Sub ChangeViewPane(sender As Object, e As SelectionChangedEventArgs)
        If _paneChanging Then Return
        Dim pane = PaneOf(sender)
        If pane Is Nothing Then Return
        ActivatePane(pane)
        SetPaneView(pane, pane.Selector.SelectedIndex)
    End Sub

    ' The maximize button shows its pane alone, or all panes again.
    Private Sub MaximizePane(sender As Object, e As RoutedEventArgs)
        Dim pane = _viewPanes.FirstOrDefault(Function(p) p.Header.Children.Contains(TryCast(sender, UIElement)))
        If pane Is Nothing Then Return
        ActivatePane(pane)
        _maximizedPane = Not _maximizedPane
        ArrangeViewPanes()
    End Sub

    Private Sub PnlBody2D_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        PaneOf(sender)?.Form.RefrescarDibujo()
    End Sub

    Private Sub Host2D_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        _frm?.RefrescarDibujo()
    End Sub

    Private Sub DrawViewWinForms_Loaded(sender As Object, e As RoutedEventArgs)
        _frm?.RefrescarDibujo()
    End Sub

    ''' <summary>The slope rosette shown as a guide in the 2D views; Nothing removes it.</summary>
    Public Sub SetRosetteGuide(rosette As GalvaRo.Earthworks.BenchedSurface.SlopeRosette)
        _rosetteGuide = rosette
        _frm?.SetRosetteGuide(rosette)
        For Each pane In _viewPanes
            pane.Form.SetRosetteGuide(rosette)
        Next
    End Sub

    Private Function SelectedEntityRefs() As EntityRef()
        Return SelectedNodes.Select(Function(node) New EntityRef With {.Tipo = node.Tipo, .GroupIndex = node.GroupIndex}).ToArray()
    End Function

    Private Function CanGenerateSelectedSectionLoft() As Boolean
        Return _proyecto IsNot Nothing AndAlso SectionLoftOperations.CanGenerate(_proyecto, SelectedEntityRefs())
    End Function

    ' "Generate 3D model": a solid lofted through the selected sections.
    Private Sub CtxGenerarModelo3D_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If Not CanGenerateSelectedSectionLoft() Then Return
        Dim dialog As New SectionLoftDialog(_proyecto, SelectedEntityRefs()) With {.Owner = Window.GetWindow(Me)}
        AddHandler dialog.ModelGenerated, AddressOf RefreshAfterEllipsoidChange
        dialog.Show()
    End Sub

End Class
