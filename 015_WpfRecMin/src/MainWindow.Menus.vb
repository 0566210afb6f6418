' Menu items that MainWindow.18.xaml.vb handles; the main menu is built in code.
Partial Public Class MainWindow
    Friend WithEvents MnuExportarDxf As New System.Windows.Controls.MenuItem
    Friend WithEvents MnuEconomicBlock As New System.Windows.Controls.MenuItem
    Friend WithEvents mnuModoSuperficieAterrada As New System.Windows.Controls.MenuItem With {.IsCheckable = True}
End Class
