Partial Public Class DrawViewWinForms

    Inherits System.Windows.Controls.UserControl

End Class
