''' <summary>
''' Scales WinForms layout values by DeviceDpiOf over 96. Pixels converts one value: 10 at 144 gives
''' 15. Complete walks the form's control tree once, scaling padding, margins, size limits and fixed
''' sizes by one factor, then sets the form to Dpi auto-scaling with that DPI. Grids, up-down boxes
''' and combo boxes are scaled, but their child controls are left alone.
''' </summary>
Public NotInheritable Class RecMinDpiLayout
    Public Shared Function Pixels(control As Control, value As Integer) As Integer
        Return CInt(Math.Round(value * DeviceDpiOf(control) / 96.0R))
    End Function

    Public Shared Sub Complete(form As Form)
        Dim factor = DeviceDpiOf(form) / 96.0F
        ScaleConstraints(form, factor)
        form.AutoScaleDimensions = New SizeF(DeviceDpiOf(form), DeviceDpiOf(form))
        form.AutoScaleMode = AutoScaleMode.Dpi
    End Sub

    Private Shared Sub ScaleConstraints(control As Control, factor As Single)
        control.SuspendLayout()
        ' Size is captured before the new MinimumSize and MaximumSize can clamp it, so fixed sizes
        ' scale from the original values.
        Dim originalSize = control.Size
        Dim scale As Func(Of Integer, Integer) = Function(value) CInt(Math.Round(value * factor))
        Dim scalePadding As Func(Of Padding, Padding) = Function(p) New Padding(scale(p.Left), scale(p.Top),
                                                                                scale(p.Right), scale(p.Bottom))
        control.Padding = scalePadding(control.Padding)
        control.Margin = scalePadding(control.Margin)

        If Not TypeOf control Is Form Then
            control.MinimumSize = New Size(scale(control.MinimumSize.Width), scale(control.MinimumSize.Height))
            control.MaximumSize = New Size(scale(control.MaximumSize.Width), scale(control.MaximumSize.Height))

            If Not control.AutoSize Then
                ' Top and Bottom docked controls take their width from the parent, so only height
                ' is scaled; other dock styles are left as they are.
                If control.Dock = DockStyle.Top OrElse control.Dock = DockStyle.Bottom Then
                    control.Height = scale(originalSize.Height)
                End If
                If control.Dock = DockStyle.None Then
                    control.Size = New Size(scale(originalSize.Width), scale(originalSize.Height))
                End If
            End If
        End If

        If TypeOf control Is TableLayoutPanel Then
            Dim table = CType(control, TableLayoutPanel)
            For Each rowStyle As RowStyle In table.RowStyles
                ' Only Absolute rows and columns hold pixel sizes; Percent and AutoSize styles are
                ' not scaled.
                If rowStyle.SizeType = SizeType.Absolute Then rowStyle.Height *= factor
            Next
            For Each columnStyle As ColumnStyle In table.ColumnStyles
                If columnStyle.SizeType = SizeType.Absolute Then columnStyle.Width *= factor
            Next
        ElseIf TypeOf control Is DataGridView Then
            Dim grid = CType(control, DataGridView)
            ' Row height is at least the font height plus a scaled 8: a 20 template at factor 1.5
            ' gives 30 unless the font needs more.
            grid.RowTemplate.Height = Math.Max(scale(grid.RowTemplate.Height), grid.Font.Height + scale(8))
            grid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
            grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCellsExceptHeaders
        End If

        If Not TypeOf control Is DataGridView AndAlso
           Not TypeOf control Is UpDownBase AndAlso
           Not TypeOf control Is ComboBox Then
            For Each child As Control In control.Controls
                ScaleConstraints(child, factor)
            Next
        End If
        control.ResumeLayout(True)
    End Sub
End Class
