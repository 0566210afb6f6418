' Lets WPF code use a Windows Forms color dialog: IsDark judges the theme from the
' AppBackgroundBrush resource, and Show borrows the element's WPF window handle as the dialog
' owner, or shows it unowned when there is no window.
Imports RMFreeForms
Imports System.Windows
Imports System.Windows.Interop

Public NotInheritable Class GeometryColorPicker
    Public Shared Function IsDark(element As FrameworkElement) As Boolean
        Dim theme = TryCast(element.TryFindResource("AppBackgroundBrush"), System.Windows.Media.SolidColorBrush)
        If theme Is Nothing Then Return False
        Dim color = theme.Color
        ' Weighted brightness below 128 counts as dark; mid grey (128,128,128) gives exactly 128,
        ' so it is not dark.
        Return 0.299 * color.R + 0.587 * color.G + 0.114 * color.B < 128
    End Function

    Public Shared Function Show(dialog As GeometryColorDialog, element As FrameworkElement) As System.Windows.Forms.DialogResult
        Dim ownerWindow = TryCast(element, Window)
        If ownerWindow Is Nothing Then ownerWindow = Window.GetWindow(element)
        If ownerWindow Is Nothing Then Return dialog.ShowDialog()
        Dim handle = New WindowInteropHelper(ownerWindow).EnsureHandle()
        Dim owner As New System.Windows.Forms.NativeWindow()
        owner.AssignHandle(handle)
        Try
            Return dialog.ShowDialog(owner)
        Finally
            owner.ReleaseHandle()
        End Try
    End Function
End Class
