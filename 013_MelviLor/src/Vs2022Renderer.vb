''' <summary>
''' Uses Vs2022ColorTable, and paints the strip and item backgrounds with its colors.
''' </summary>
Public Class Vs2022Renderer
    Inherits ToolStripProfessionalRenderer

    ''' <summary>
    ''' The table passed to the base is what ColorTable returns in the overrides below.
    ''' </summary>
    Public Sub New()
        MyBase.New(New Vs2022ColorTable())
    End Sub

    Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
        ' Clearing with one color replaces the base gradient, so the whole strip is a flat
        ' ToolStripGradientBegin.
        e.Graphics.Clear(ColorTable.ToolStripGradientBegin)
    End Sub

    Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
        Dim r = New Rectangle(Point.Empty, e.Item.Size)
        ' Items that are neither selected nor pressed get no fill and show the strip background.
        ' The type check confines the Pressed test to menu items.
        If e.Item.Selected OrElse (TypeOf e.Item Is ToolStripMenuItem AndAlso CType(e.Item, ToolStripMenuItem).Pressed) Then
            Using b As New SolidBrush(ColorTable.MenuItemSelected)
                e.Graphics.FillRectangle(b, r)
            End Using
        End If
    End Sub

    Protected Overrides Sub OnRenderButtonBackground(e As ToolStripItemRenderEventArgs)
        ' Permite hover/checked con azul estilo dark
        Dim btn = TryCast(e.Item, ToolStripButton)
        Dim r = New Rectangle(Point.Empty, e.Item.Size)

        ' Transparent marks "no fill": the final check skips painting for it, so buttons that are
        ' neither checked nor hovered keep the strip background.
        Dim c As Color = Color.Transparent
        If btn IsNot Nothing Then
            ' Checked is tested first, so a checked button stays blue even while hovered.
            If btn.Checked Then
                c = ColorTable.CheckBackground
            ElseIf btn.Selected Then
                c = ColorTable.ButtonSelectedHighlight
            End If
        Else
            ' Otros items (dropdown, etc.)
            If e.Item.Selected Then c = ColorTable.ButtonSelectedHighlight
        End If

        If c <> Color.Transparent Then
            Using b As New SolidBrush(c)
                e.Graphics.FillRectangle(b, r)
            End Using
        End If
    End Sub

End Class
