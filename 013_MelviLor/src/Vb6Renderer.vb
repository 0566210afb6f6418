''' <summary>
''' Draws tool strips and menus in a flat classic style on top of the color table. Strip backgrounds
''' are cleared to Control. Hovered or pressed menu items get a ControlLight fill with a ControlDark
''' border. Tool strip buttons are drawn as standard push buttons.
''' </summary>
Public Class Vb6Renderer
    Inherits ToolStripProfessionalRenderer

    Public Sub New()
        MyBase.New(New Vb6ColorTable())
    End Sub

    Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
        e.Graphics.Clear(SystemColors.Control)
    End Sub

    Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
        Dim r As New Rectangle(Point.Empty, e.Item.Size)

        If e.Item.Selected OrElse (TypeOf e.Item Is ToolStripMenuItem AndAlso DirectCast(e.Item, ToolStripMenuItem).Pressed) Then
            Using br As New SolidBrush(SystemColors.ControlLight)
                e.Graphics.FillRectangle(br, r)
            End Using

            ControlPaint.DrawBorder(e.Graphics, r, SystemColors.ControlDark, ButtonBorderStyle.Solid)
        End If
    End Sub

    Protected Overrides Sub OnRenderButtonBackground(e As ToolStripItemRenderEventArgs)
        Dim btn = TryCast(e.Item, ToolStripButton)
        Dim r As New Rectangle(Point.Empty, e.Item.Size)

        ' Items that are not plain ToolStripButtons keep the base renderer's drawing.
        If btn Is Nothing Then
            MyBase.OnRenderButtonBackground(e)
            Return
        End If

        ' A checked button is drawn Pushed even while hovered; a hovered unchecked one is Flat;
        ' otherwise it is Normal.
        Dim bs = ButtonState.Normal
        If btn.Checked Then
            bs = ButtonState.Pushed
        ElseIf btn.Selected Then
            bs = ButtonState.Flat
        End If

        ControlPaint.DrawButton(e.Graphics, r, bs)
    End Sub
End Class
