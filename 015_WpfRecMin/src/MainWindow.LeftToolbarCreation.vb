' Builds the five left-side tool panels and keeps their toggle buttons in step with the active
' project, alongside the handler that flips how selected boreholes are drawn. Each panel is a
' one-column UniformGrid filled by a matching Poblar routine and wrapped in a named Border. The
' shared _leftToolbars dictionary maps a LeftToolbarKind to that panel and its grid. The
' visibility and update routines reach the buttons only through this dictionary, so they do
' nothing for a kind that has not been registered in it. Button state is read back from the
' project by searching each grid for ToggleButtons by name.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports System.Text.RegularExpressions
Imports System.Windows.Media
Imports MelviLor
Imports MelviLor.ModeloGeometria
Imports GarmeRen

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Turns a click on the "barras" or "lito" toggle into undoable edit commands on the selected
    ''' borehole groups. The change goes through proj.EjecutarComando rather than straight into the
    ''' groups.
    ''' </summary>
    Private Sub Son_Toggle_Click(sender As Object, e As RoutedEventArgs)
        Dim toggle = TryCast(sender, ToggleButton)
        If toggle Is Nothing Then Exit Sub

        Dim proj = GetActiveProyecto()
        If proj Is Nothing OrElse proj.Sondeos Is Nothing Then Exit Sub

        Dim selected = proj.GetGroups(TipoEntidad.Sondeo)
        Dim cmds As New List(Of IEditCommand)
        Dim description As String
        Dim cmd As IEditCommand

        ' The toggle's Name picks the property to change; the toggle's own checked state is never
        ' read.
        Select Case toggle.Name
            Case "barras"
                ' Cambiar visualizacion de ensayos en barras de los sondeos seleccionados
                description = TranslateMainWindow("Command.ChangeAssayDisplay")
                ' Each group gets its own command aimed at its index in the shared selection list.
                ' Each group's value is flipped on its own, so a mixed selection stays mixed: if A
                ' shows assays and B does not, A turns off and B turns on.
                For idx = 0 To selected.Count - 1
                    Dim grupo = TryCast(selected(idx), SondeoGroup)
                    ' Entries that are not SondeoGroup instances, or are marked deleted, are
                    ' skipped and get no command.
                    If grupo Is Nothing OrElse grupo.Deleted Then Continue For

                    ' The new value is taken from the group's state before any command runs, which
                    ' is why the getter and setter lambdas are passed along separately.
                    Dim newValue = Not grupo.DrawAssays
                    cmds.Add(New GroupPropertyChangeCommand(Of Boolean)(proj, selected, {idx},
                                                                       Function(group) DirectCast(group, SondeoGroup).DrawAssays,
                                                                       Sub(group, value) DirectCast(group, SondeoGroup).DrawAssays = value,
                                                                       newValue, description))
                Next
            Case "lito"
                ' Cambiar visualizacion de litologia en sondeos seleccionados
                description = TranslateMainWindow("Command.ChangeLithologyDisplay")
                For idx = 0 To selected.Count - 1
                    Dim grupo = TryCast(selected(idx), SondeoGroup)
                    If grupo Is Nothing OrElse grupo.Deleted Then Continue For

                    Dim newValue = Not grupo.DrawLithology
                    cmds.Add(New GroupPropertyChangeCommand(Of Boolean)(proj, selected, {idx},
                                                                       Function(group) DirectCast(group, SondeoGroup).DrawLithology,
                                                                       Sub(group, value) DirectCast(group, SondeoGroup).DrawLithology = value,
                                                                       newValue, description))
                Next
            ' Any other toggle name leaves without building or running anything.
            Case Else
                Exit Sub
        End Select

        ' If every selected entry was skipped, nothing runs, so no empty command reaches the
        ' project.
        If cmds.Count = 0 Then Exit Sub
        ' A lone command runs as it is; several are wrapped in one CompositeCommand under the
        ' shared description, so one click is one undo step.
        If cmds.Count = 1 Then cmd = cmds(0) Else cmd = New CompositeCommand(cmds, description)
        proj.EjecutarComando(cmd)
    End Sub

    Private Sub Son_Click(sender As Object, e As RoutedEventArgs)
        Dim element = TryCast(sender, FrameworkElement)
        If element Is Nothing Then Exit Sub

        Select Case element.Name
            Case "cfgson"

            Case "cfgsonlit"

            Case "cfgsonbar"

            Case "sondesact"

            Case "sonsel"

            Case "sonnoact"

            Case "sonacttodos"

            Case "sonno"

            Case "soncopy"

            Case "sonedit"

        End Select
    End Sub

    ''' <summary>
    ''' Builds the lines panel. Rows = 0 with Columns = 1 makes the UniformGrid add one row per
    ''' child, so the panel stacks however many buttons PoblarToolbarLin adds. The grid is filled
    ''' before it is wrapped in the Border named "tbLin".
    ''' </summary>
    Private Function CrearToolbarLinWpf() As Border
        Dim grid As New UniformGrid() With {
            .Columns = 1,
            .Rows = 0,
            .Margin = New Thickness(1)
        }

        PoblarToolbarLin(grid)

        Dim borde As New Border() With {
            .Name = "tbLin",
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(1),
            .Margin = New Thickness(1),
            .Child = grid
        }

        Return borde
    End Function

    ''' <summary>
    ''' Same layout as the lines panel, filled by PoblarToolbarEncajes and wrapped in the Border
    ''' named "tbEncajes"; UpdateEncajesToolbarFromProject later finds its toggles by name.
    ''' </summary>
    Private Function CrearToolbarEncajesWpf() As Border
        Dim grid As New UniformGrid() With {
            .Columns = 1,
            .Rows = 0,
            .Margin = New Thickness(1)
        }

        PoblarToolbarEncajes(grid)

        Dim borde As New Border() With {
            .Name = "tbEncajes",
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(1),
            .Margin = New Thickness(1),
            .Child = grid
        }

        Return borde
    End Function

    ''' <summary>
    ''' Same single-column layout for the surfaces panel, filled by PoblarToolbarSup and named
    ''' "tbSup".
    ''' </summary>
    Private Function CrearToolbarSupWpf() As Border
        Dim grid As New UniformGrid() With {
            .Columns = 1,
            .Rows = 0,
            .Margin = New Thickness(1)
        }

        PoblarToolbarSup(grid)

        Dim borde As New Border() With {
            .Name = "tbSup",
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(1),
            .Margin = New Thickness(1),
            .Child = grid
        }

        Return borde
    End Function

    ''' <summary>
    ''' Same single-column layout for the points panel, filled by PoblarToolbarPts and named
    ''' "tbPts".
    ''' </summary>
    Private Function CrearToolbarPtsWpf() As Border
        Dim grid As New UniformGrid() With {
            .Columns = 1,
            .Rows = 0,
            .Margin = New Thickness(1)
        }

        PoblarToolbarPts(grid)

        Dim borde As New Border() With {
            .Name = "tbPts",
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(1),
            .Margin = New Thickness(1),
            .Child = grid
        }

        Return borde
    End Function

    ''' <summary>
    ''' Same single-column layout for the triangulation panel, filled by PoblarToolbarT3 and named
    ''' "tbT3"; UpdateTriangulosToolbarFromProject later reads its toggles.
    ''' </summary>
    Private Function CrearToolbarT3Wpf() As Border
        Dim grid As New UniformGrid() With {
            .Columns = 1,
            .Rows = 0,
            .Margin = New Thickness(1)
        }

        PoblarToolbarT3(grid)

        Dim borde As New Border() With {
            .Name = "tbT3",
            .BorderBrush = Brushes.LightGray,
            .BorderThickness = New Thickness(1),
            .Padding = New Thickness(1),
            .Margin = New Thickness(1),
            .Child = grid
        }

        Return borde
    End Function

    ''' <summary>
    ''' A kind missing from _leftToolbars is ignored. Otherwise the stored IsVisible flag and the
    ''' panel's Visibility are set together, and Collapsed makes a hidden panel take no layout
    ''' space.
    ''' </summary>
    Private Sub SetLeftToolbarVisible(kind As LeftToolbarKind, visible As Boolean)
        If Not _leftToolbars.ContainsKey(kind) Then Exit Sub
        Dim info = _leftToolbars(kind)
        info.IsVisible = visible
        info.Panel.Visibility = If(visible, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Sets the fill and edge toggles from the project's triangulation groups, then refreshes each
    ''' toggle's icon. It leaves early if there is no panel, grid, project or triangulation data.
    ''' </summary>
    Private Sub UpdateTriangulosToolbarFromProject()
        If Not _leftToolbars.ContainsKey(LeftToolbarKind.Triangulos) Then Exit Sub

        Dim grid = _leftToolbars(LeftToolbarKind.Triangulos).Grid
        If grid Is Nothing Then Exit Sub

        Dim proj = Me.GetActiveProyecto()
        If proj Is Nothing OrElse proj.Triangulos Is Nothing Then Exit Sub

        ' Null and deleted groups are dropped first, so they neither block nor satisfy the "all"
        ' tests below.
        Dim groups = proj.Triangulos.Groups.Where(Function(group) group IsNot Nothing AndAlso Not group.Deleted).ToList()
        ' A toggle shows checked only when every remaining group agrees: with 3 groups, 2 of them
        ' filled, allFillEnabled is False. With no groups, both values are False rather than the
        ' True that All would give for an empty list.
        Dim allFillEnabled = If(groups.Count > 0, groups.All(Function(group) group.FillEnabled), False)
        Dim allEdgeSame = If(groups.Count > 0, groups.All(Function(group) group.EdgeSameAsFill), False)

        For Each element In grid.Children
            Dim toggle = TryCast(element, ToggleButton)
            If toggle Is Nothing Then Continue For
            Select Case toggle.Name
                Case "t3_fill"
                    toggle.IsChecked = allFillEnabled
                Case "t3_edgecolor"
                    toggle.IsChecked = allEdgeSame
            End Select

            ' Called for every toggle in the grid; ActualizarIconoToggleTriangulacion ignores
            ' names other than the two triangulation toggles.
            ActualizarIconoToggleTriangulacion(toggle)
        Next
    End Sub

    ''' <summary>
    ''' Swaps the image inside a triangulation toggle to match its checked state. Both toggles use
    ''' "t3_r2" when unchecked. An indeterminate (Nothing) IsChecked counts as unchecked in VB's If
    ''' operator. Toggles whose content is not an Image are left alone.
    ''' </summary>
    Private Sub ActualizarIconoToggleTriangulacion(toggle As ToggleButton)
        If toggle Is Nothing Then Exit Sub

        Dim image = TryCast(toggle.Content, Image)
        If image Is Nothing Then Exit Sub

        Dim iconKey As String
        Select Case toggle.Name
            Case "t3_fill"
                iconKey = If(toggle.IsChecked, "t3_r1", "t3_r2")
            Case "t3_edgecolor"
                iconKey = If(toggle.IsChecked, "t3_r4", "t3_r2")
            Case Else
                Exit Sub
        End Select

        image.Source = LoadToolbarIcon(GetToolbarIconPath(iconKey))
    End Sub

    ''' <summary>
    ''' Reports whether the project holds any geometry that snapping could use. It checks categories
    ''' in order and returns at the first one with content. Notes count only when visible and not
    ''' deleted; boreholes count when not deleted whatever their visibility; lines, surfaces,
    ''' triangles and points count by their totals.
    ''' </summary>
    Private Function HayGeometriaParaEncajar(proj As ProyectoGeom) As Boolean
        If proj Is Nothing Then Return False

        ' Verificar notas
        If proj.Notas.Groups.Any(Function(g) Not g.Deleted AndAlso g.Visible AndAlso g.Count > 0) Then
            Return True
        End If
        If proj.Lineas IsNot Nothing AndAlso proj.Lineas.SegmentCount > 0 Then
            Return True
        End If
        If proj.Superficies IsNot Nothing AndAlso proj.Superficies.SegmentCount > 0 Then
            Return True
        End If
        If proj.Triangulos IsNot Nothing AndAlso proj.Triangulos.TriangleCount > 0 Then
            Return True
        End If
        If proj.Puntos IsNot Nothing AndAlso proj.Puntos.PointCount > 0 Then
            Return True
        End If

        If proj.Sondeos IsNot Nothing AndAlso
           proj.Sondeos.Groups.Any(Function(g) g IsNot Nothing AndAlso Not g.Deleted AndAlso g.Count > 0) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Copies the project's snap flags onto the snap panel's toggles, matching them by button name.
    ''' </summary>
    Private Sub UpdateEncajesToolbarFromProject()
        If Not _leftToolbars.ContainsKey(LeftToolbarKind.Encajes) Then Exit Sub

        Dim grid = _leftToolbars(LeftToolbarKind.Encajes).Grid
        If grid Is Nothing Then Exit Sub

        Dim proj = GetActiveProyecto()

        ' With no active project, the line, surface, triangle and point snaps show unchecked while
        ' the bar and geo snaps show checked.
        If proj Is Nothing Then
            ' Sin proyecto activo: desactivar todos los encajes
            For Each element In grid.Children
                Dim toggle = TryCast(element, ToggleButton)
                If toggle Is Nothing Then Continue For

                Select Case toggle.Name
                    Case "encajalin", "encajasup", "encajat3", "encajapts"
                        ' Desactivar encajes cuando no hay proyecto activo
                        toggle.IsChecked = False

                    Case "encajabarras", "encajageo"
                        ' Marcar los encajes de barras y geo cuando no hay proyecto
                        toggle.IsChecked = True
                End Select
            Next
            Exit Sub
        End If

        ' Con proyecto activo: actualizar estados de encajes
        For Each element In grid.Children
            Dim toggle = TryCast(element, ToggleButton)
            If toggle Is Nothing Then Continue For

            Select Case toggle.Name
                Case "encajalin"
                    toggle.IsChecked = (proj IsNot Nothing AndAlso proj.Snap.SnapLines)

                Case "encajasup"
                    toggle.IsChecked = (proj IsNot Nothing AndAlso proj.Snap.SnapSurfaces)

                Case "encajat3"
                    toggle.IsChecked = (proj IsNot Nothing AndAlso proj.Snap.SnapTriangles)

                Case "encajapts"
                    toggle.IsChecked = (proj IsNot Nothing AndAlso proj.Snap.SnapPoints)

                Case "encajabarras"
                    toggle.IsChecked = (proj IsNot Nothing AndAlso proj.Snap.SnapBarras)

                Case "encajageo"
                    toggle.IsChecked = (proj IsNot Nothing AndAlso proj.Snap.SnapGeo)
            End Select
        Next
    End Sub

End Class
