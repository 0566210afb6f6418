''' <summary>
''' Panel set up for user-painted, double-buffered drawing, with all painting done during WM_PAINT.
''' </summary>
Public Class CanvasPanel
    Inherits Panel

    Sub New()
        DoubleBuffered = True
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                ControlStyles.OptimizedDoubleBuffer Or
                ControlStyles.UserPaint,
                True)
        UpdateStyles()
    End Sub

End Class
