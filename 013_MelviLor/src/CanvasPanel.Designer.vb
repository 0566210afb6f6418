Partial Class CanvasPanel
    Inherits System.Windows.Forms.Panel

End Class
