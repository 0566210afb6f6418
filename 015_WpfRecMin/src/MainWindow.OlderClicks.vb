' Click handlers that open tool windows from the main window. The surface-cone and T3 handlers
' take the active view's project and open a modeless dialog owned by the window. Each dialog gets
' a callback that rebuilds the view's triangle tree at the given index and refreshes the window.
' The open dialog is kept in a field until it closes. The two drill-hole selection handlers open
' their selection forms modally through a queued dispatcher call.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Threading
Imports MelviLor
Imports GalvaRo.Annotations
Imports RMFreeCore.Geometry.Triangulation
Imports RMFreeCore.Models
Imports GarmeRen

Partial Public Class MainWindow
    Inherits Window

    Private Sub BtnSurfCone_Click(sender As Object, e As RoutedEventArgs)
        If Not Me._disableGeometryRendering Then

            Dim winView = Me.GetActiveWinFormsView()
            If winView Is Nothing Then Return
            Dim proyecto = winView.Proyecto

            Dim dialog As New BlockSurfaceConeDialog(proyecto,
                Sub(index As Integer)
                    ' The callback can fire after the user has switched views or the project has
                    ' been disposed or replaced, so it rebuilds only when the captured view and
                    ' project are still current.
                    If Not proyecto.IsDisposed AndAlso
                       ReferenceEquals(winView, Me.GetActiveWinFormsView()) AndAlso
                       ReferenceEquals(proyecto, winView.Proyecto) Then
                        winView.RebuildTreeFromProyecto(TipoEntidad.Triangulo, index)
                        Me.RefreshAfterProjectChange(winView)
                    End If
                End Sub)
            dialog.Owner = Me
            AddHandler dialog.Closed,
                Sub()
                    ' The field is cleared only if it still points to this dialog, so closing an
                    ' older dialog does not drop a newer one stored after it.
                    If ReferenceEquals(Me._blockSurfaceConeDialog, dialog) Then
                        Me._blockSurfaceConeDialog = Nothing
                    End If
                End Sub

            Me._blockSurfaceConeDialog = dialog
            dialog.Show()

        End If
    End Sub

    Private Sub Btn_blk_sondeos_cylinder_Click(sender As Object, e As RoutedEventArgs)

        Dim bsd As New RecMinPro.Frm_blk_select

        bsd.BloqueSondeo = True
        bsd.Selecting = True
        ' BeginInvoke queues the modal ShowDialog, so this click handler returns before the form's
        ' modal loop starts.
        Me.Dispatcher.BeginInvoke(New Action(Sub() bsd.ShowDialog()))

    End Sub

    Private Sub BtnBlk_sondeos_Click(sender As Object, e As RoutedEventArgs)
        Dim fms As New RMFreeForms.Frm_sondeos_select
        fms.Selecting = True
        Me.Dispatcher.BeginInvoke(New Action(Sub() fms.ShowDialog()))
    End Sub

    Private Sub BtnBlk_T3_Click(sender As Object, e As RoutedEventArgs)
        If Not Me._disableGeometryRendering Then

            Dim winView = Me.GetActiveWinFormsView()
            If winView Is Nothing Then Return
            Dim proyecto = winView.Proyecto

            Dim dialog As New BlockT3Dialog(proyecto,
                Sub(index As Integer)
                    If Not proyecto.IsDisposed AndAlso ReferenceEquals(winView, Me.GetActiveWinFormsView()) Then
                        winView.RebuildTreeFromProyecto(TipoEntidad.Triangulo, index)
                        Me.RefreshAfterProjectChange(winView)
                    End If
                End Sub)
            dialog.Owner = Me
            AddHandler dialog.Closed,
                Sub()
                    ' The same rule as the cone dialog applies: a stale dialog closing leaves the
                    ' current field untouched.
                    If ReferenceEquals(Me._blockT3Dialog, dialog) Then
                        Me._blockT3Dialog = Nothing
                    End If
                End Sub

            Me._blockT3Dialog = dialog
            dialog.Show()

        End If

    End Sub
End Class
