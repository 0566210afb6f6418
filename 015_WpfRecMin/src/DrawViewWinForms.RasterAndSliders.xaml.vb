' Handles user actions in the drawing view: keyboard editing on numeric sliders, colour lookup for
' drawn items, saving the tree column width, teardown of the project and its view objects, and
' context-menu commands for blocks, rasters and triangle textures. Slider edits are opened with
' BeginSliderEdit on key down and closed with CommitSliderEdit on key up, and both handlers match
' the same key set. The context-menu handlers read the current tree selection and check group
' indexes against the collections in _proyecto before opening a dialog. The texture handler copies
' the layers before its dialog opens and passes both the old and the new layers to a command run
' through EjecutarComando.
Imports System.Reflection.PortableExecutable
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports HelixToolkit.Wpf.SharpDX
Imports MelviLor
Imports MelviLor.ModeloGeometria
Imports GalvaRo
Imports GarmeRen
Imports SharpDX

Partial Public Class DrawViewWinForms
    Inherits System.Windows.Controls.UserControl

#Disable Warning IDE1006

    '------------------------------------
    #Region "View3D command actions"
    '------------------------------------

    Private Sub NumericSlider_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim s As Slider = TryCast(sender, Slider)
        Dim vm = TryCast(s?.DataContext, PropVM)
        ' Keys are ignored unless the slider's DataContext is an enabled PropVM.
        If vm Is Nothing OrElse Not vm.IsEnabled Then Exit Sub

        Select Case e.Key
            ' Enter matches this Case, which has no statements, so it does nothing and never
            ' reaches the edit branch below.
            Case Key.Enter
            ' =======================================================
            ' Intercept directional and deletion keys BEFORE they
            ' reach the panel and trigger its zoom behaviour
            ' =======================================================
            Case Key.Back, Key.Delete,
                 Key.Up, Key.Down, Key.Left, Key.Right,
                 Key.Add, Key.OemPlus, Key.Subtract, Key.OemMinus,
                 Key.I, Key.J, Key.K, Key.L,
                 Key.W, Key.A, Key.S, Key.D, Key.Q, Key.E

                ' e.Handled is left unchanged, so the slider still processes the key after the
                ' edit has begun.
                vm.BeginSliderEdit()
        End Select


    End Sub

    ''' <summary>
    ''' Unlike key down, this does not check IsEnabled, so any PropVM slider commits when one of the
    ''' listed keys is released.
    ''' </summary>
    Private Sub NumericSlider_PreviewKeyUp(sender As Object, e As KeyEventArgs)
        Select Case e.Key
            Case Key.Back, Key.Delete,
                 Key.Up, Key.Down, Key.Left, Key.Right,
                 Key.Add, Key.OemPlus, Key.Subtract, Key.OemMinus,
                 Key.I, Key.J, Key.K, Key.L,
                 Key.W, Key.A, Key.S, Key.D, Key.Q, Key.E

                Dim s As Slider = TryCast(sender, Slider)
                Dim vm = TryCast(s?.DataContext, PropVM)
                vm?.CommitSliderEdit()
        End Select
    End Sub


    ''' <summary>
    ''' Each entity type reads ColorArgb from its own project group collection. For most types, 0
    ''' means no colour is set and the collection default or a fixed colour is used instead; for
    ''' example, a Linea group with ColorArgb 0 returns Lineas.DefaultLineColor. Capa and Nota
    ''' return the group value even when it is 0, and any other type returns gray. GroupIndex is not
    ''' range-checked here.
    ''' </summary>
    Private Function GetColorArgbForItem(it As DrawItem) As Integer
        Select Case it.Key.Tipo
            Case TipoEntidad.Capa
                Return _proyecto.Capas.Groups(it.Key.GroupIndex).ColorArgb
            Case TipoEntidad.Nota
                Return _proyecto.Notas.Groups(it.Key.GroupIndex).ColorArgb
            Case TipoEntidad.Linea
                Dim g = _proyecto.Lineas.Groups(it.Key.GroupIndex)
                Return If(g.ColorArgb <> 0, g.ColorArgb, _proyecto.Lineas.DefaultLineColor)
            Case TipoEntidad.Superficie
                Dim g = _proyecto.Superficies.Groups(it.Key.GroupIndex)
                Return If(g.ColorArgb <> 0, g.ColorArgb, _proyecto.Superficies.DefaultColor)
            Case TipoEntidad.Punto
                Dim g = _proyecto.Puntos.Groups(it.Key.GroupIndex)
                Return If(g.ColorArgb <> 0, g.ColorArgb, _proyecto.Puntos.DefaultColor)
            Case TipoEntidad.Triangulo
                Dim g = _proyecto.Triangulos.Groups(it.Key.GroupIndex)
                Return If(g.ColorArgb <> 0, g.ColorArgb, Drawing.Color.LightGreen.ToArgb())
            Case TipoEntidad.Bloque
                Dim g = _proyecto.Bloques.Groups(it.Key.GroupIndex)
                Return If(g.ColorArgb <> 0, g.ColorArgb, Drawing.Color.LightGreen.ToArgb())
            Case TipoEntidad.Sondeo
                Dim g = _proyecto.Sondeos.Groups(it.Key.GroupIndex)
                Return If(g.ColorArgb <> 0, g.ColorArgb, Drawing.Color.LightBlue.ToArgb())
            Case TipoEntidad.Imagen
                Dim g = _proyecto.Rasters.Groups(it.Key.GroupIndex)
                Return If(g.ColorArgb <> 0, g.ColorArgb, Drawing.Color.LightBlue.ToArgb())
        End Select
        Return Drawing.Color.Gray.ToArgb()
    End Function

    ''' <summary>
    ''' The width is only saved while the tree panel is visible and a project is loaded.
    ''' </summary>
    Private Sub GridSplitter_DragCompleted(sender As Object, e As System.Windows.Controls.Primitives.DragCompletedEventArgs)
        If panelTree.Visibility = Visibility.Visible AndAlso _proyecto IsNot Nothing Then
            ' The read runs later at Loaded priority, after pending layout work, so
            ' colTree.ActualWidth holds the width produced by the drag.
            Dispatcher.BeginInvoke(Sub()
                                       _proyecto.TreeWidth = colTree.ActualWidth
                                   End Sub, System.Windows.Threading.DispatcherPriority.Loaded)
        End If
    End Sub

    ''' <summary>
    ''' The view panes are released first and event handlers are removed, then the view objects are
    ''' disposed, and the project itself is disposed last. _frm, _panel and _proyecto are set to
    ''' Nothing, so a repeated call skips them.
    ''' </summary>
    Public Sub DisposeProyecto()
        DisposeViewPanes()
        If _proyecto IsNot Nothing Then
            RemoveHandler _proyecto.ProyectoModificado, AddressOf OnProyectoModificado
            RemoveHandler _proyecto.SondeoZonesChanged, AddressOf OnSondeoZonesChanged
            RemoveHandler _proyecto.SondeoSurveyChanged, AddressOf OnSondeoZonesChanged
            RemoveHandler _proyecto.OrdenDibujoModificado, AddressOf OnOrdenDibujoModificado
            RemoveHandler _proyecto.SelectionChanged, AddressOf OnSelectionChanged
        End If

        If View3D IsNot Nothing Then DirectCast(View3D, IDisposable)?.Dispose()

        If _frm IsNot Nothing Then
            _frm.Dispose()
            _frm = Nothing
        End If
        If _panel IsNot Nothing Then
            _panel.Dispose()
            _panel = Nothing
        End If
        If _proyecto IsNot Nothing Then
            _proyecto.Dispose()
            _proyecto = Nothing
        End If
    End Sub

    Private Sub CtxBlockActiveReport_Click(sender As Object, e As RoutedEventArgs)
        ' The event is marked handled before the checks, so it stops here even when no report
        ' opens.
        e.Handled = True

        Dim selected = SelectedNodes.ToArray()
        ' The report opens only when exactly one node is selected and it is a Bloque; its
        ' GroupIndex is passed to the main window.
        If selected.Length = 1 AndAlso selected(0).Tipo = TipoEntidad.Bloque Then
            TryCast(Window.GetWindow(Me), MainWindow)?.OpenActiveBlockReport(Me, selected(0).GroupIndex)
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing unless exactly one Imagen node is selected, its index is in range, its group
    ''' is not deleted, and that group holds exactly one raster.
    ''' </summary>
    Private Function SelectedRasterForConversion() As RasterImageEntity
        If _proyecto Is Nothing OrElse SelectedNodes.Count <> 1 Then Return Nothing

        Dim node = SelectedNodes.Single()
        If node.Tipo <> TipoEntidad.Imagen OrElse
           node.GroupIndex < 0 OrElse
           node.GroupIndex >= _proyecto.Rasters.Groups.Count OrElse
           _proyecto.Rasters.Groups(node.GroupIndex).Deleted Then Return Nothing

        Dim rasters = _proyecto.Rasters.GetRastersOfGroup(node.GroupIndex).ToArray()
        Return If(rasters.Length = 1, rasters(0), Nothing)
    End Function

    Private Sub CtxConvertRaster_Click(sender As Object, e As RoutedEventArgs)
        Dim raster = SelectedRasterForConversion()
        If raster Is Nothing Then Exit Sub

        ' Any exception from creating or showing the dialog is reported in an error message box
        ' owned by the window, instead of being passed to the caller.
        Try
            Dim dialog As New RasterConversionDialog(raster)
            dialog.Owner = Window.GetWindow(Me)
            dialog.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(Window.GetWindow(Me),
                            RasterConversionDialog.T("Error", ex.Message),
                            RasterConversionDialog.T("Menu"),
                            MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub CtxConfigurarTexturas_Click(sender As Object, e As RoutedEventArgs)
        If _proyecto Is Nothing Then Return

        Dim summary = BuildSelectionSummary()
        ' The handler continues only when CanRemoveTexture accepts the selection summary.
        If Not CanRemoveTexture(summary) Then Return

        Dim triangleGroups = _proyecto.GetGroups(TipoEntidad.Triangulo)

        ' Inicializar capas si no existen
        For Each node In summary.Triangulos
            If node.GroupIndex >= 0 AndAlso
               node.GroupIndex < triangleGroups.Count Then

                ' Layers are created first so that the copies and the dialog below always have a
                ' layer list to work with.
                CType(triangleGroups(node.GroupIndex), TriangleGroup).EnsureTextureLayers()
            End If
        Next

        ' Indexes are made unique and out-of-range ones are dropped; for example, nodes with
        ' indexes 2, 2 and 7 with five groups give {2}.
        Dim triangleGroupIndexes = summary.Triangulos.
            Select(Function(n) n.GroupIndex).
            Distinct().
            Where(Function(i) i >= 0 AndAlso i < triangleGroups.Count).
            ToArray()

        ' Layer copies are taken so that the before-state passed to the command is separate from
        ' the group's live layer list.
        Dim previousLayers = triangleGroupIndexes.ToDictionary(
        Function(i) i,
        Function(i) DirectCast(triangleGroups(i), TriangleGroup).
            TextureLayers.
            Select(Function(l) l.Clone()).ToList())

        ' The dialog receives index, name and cloned layers for each group, so edits made in it do
        ' not change the live groups.
        Dim dialog As New TextureTransparencyDialog(
        triangleGroupIndexes.Select(
            Function(i) (
                i,
                triangleGroups(i).Name,
                previousLayers(i)
            )))
        dialog.Owner = Window.GetWindow(Me)

        ' A False dialog result returns here, and no group is changed.
        If Not dialog.ShowDialog() Then Return

        ' The command receives the live groups, the index set, the copies taken before the dialog,
        ' and the layers the dialog returns.
        _proyecto.EjecutarComando(New TriangleTextureLayersChangeCommand(
        triangleGroups,
        triangleGroupIndexes,
        previousLayers,
        dialog.Layers,
        TextureTransparencyDialog.T("Title")))
    End Sub

#End Region

End Class
