' Context-menu actions and multi-pane view management for a drawing view control. The line offset
' and vertex export handlers record the project, its geometry revision and the source group object
' before opening a modal dialog. After the dialog closes they check those again before changing
' the project, so edits made meanwhile are reported instead of applied. Each successful edit then
' rebuilds the tree, flags the 3D view, redraws the 2D form and notifies the main window. The
' drillhole model handlers pass only the selected drillhole group indices to the main window. The
' rest switches among one, two or four panes, shares an in-progress linear preview across them and
' composes a print page from the visible panes.
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32
Imports QuavaRex.PitOptimization
Imports MelviLor
Imports System.IO
Imports GalvaRo
Imports RMFreeForms
Imports GarmeRen

Partial Public Class DrawViewWinForms
    Inherits UserControl

    ''' <summary>
    ''' True only when no offset is running, exactly one node is selected, that node is a line and
    ''' the operations layer reports the group as available; the click handler checks this again as
    ''' its first guard.
    ''' </summary>
    Private Function CanGenerateLineOffset() As Boolean
        Dim nodes = SelectedNodes.ToArray()
        Return Not _offsetRunning AndAlso nodes.Length = 1 AndAlso nodes(0).Tipo = TipoEntidad.Linea AndAlso
            LineOffsetOperations.Available(_proyecto, nodes(0).GroupIndex)
    End Function

    Private Sub CtxLineOffset_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If Not CanGenerateLineOffset() Then Exit Sub
        Dim nodo As NodeVM = Me.SelectedNodes.Single
        Dim target = _proyecto
        ' The revision and the group object are recorded before the modal dialog so that changes
        ' made while it is open can be detected afterwards.
        Dim geometryRevision = target.GeometryRevision
        Dim sourceGroup = target.Lineas.Groups(nodo.GroupIndex)
        ' Set before the dialog opens, so a second click while the dialog is modal fails
        ' CanGenerateLineOffset; the Finally clears it on every exit path, including cancel.
        _offsetRunning = True
        Try
            Dim source = LineOffsetOperations.Capture(target, nodo.GroupIndex)
            Dim dialog As New LineOffsetDialog(source) With {.Owner = Window.GetWindow(Me)}
            If dialog.ShowDialog <> True Then Exit Sub
            ' If the project was disposed or replaced while the dialog was open, the result is
            ' dropped silently with no message.
            If target.IsDisposed OrElse Not ReferenceEquals(target, _proyecto) Then Exit Sub
            ' A changed revision, a group that is no longer available, or a slot now holding a
            ' different group object all go to the ArgumentException handler below as
            ' "SourceChanged".
            If target.GeometryRevision <> geometryRevision OrElse
                Not LineOffsetOperations.Available(target, nodo.GroupIndex) OrElse
                Not ReferenceEquals(sourceGroup, target.Lineas.Groups(nodo.GroupIndex)) Then
                Throw New ArgumentException("SourceChanged")
            End If
            Dim resultIndex = LineOffsetOperations.AddResult(
                target, nodo.GroupIndex, dialog.Result,
                LineOffsetDialog.T("Name", sourceGroup.Name), LineOffsetDialog.T("Menu"))
            ' The tree is rebuilt with the new group's index, so the result can be located in the
            ' rebuilt tree.
            RebuildTreeFromProyecto(TipoEntidad.Linea, resultIndex)
            MarkView3DForRefresh()
            _frm?.RefrescarDibujo()
            TryCast(Window.GetWindow(Me), MainWindow)?.RefreshAfterProjectChange(Me)
        Catch ex As ArgumentException
            ' Any other ArgumentException, for example one raised by Capture or AddResult, is
            ' shown as the "InvalidSource" text.
            Dim key = If(ex.Message = "SourceChanged", "SourceChanged", "InvalidSource")
            MessageBox.Show(Window.GetWindow(Me), LineOffsetDialog.T(key), LineOffsetDialog.T("Menu"),
                            MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            MessageBox.Show(Window.GetWindow(Me), LineOffsetDialog.T("Failed"), LineOffsetDialog.T("Menu"),
                            MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            _offsetRunning = False
        End Try
    End Sub

    Private Sub CtxCopyAsOtherType_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        If SelectedNodes.Count <> 1 Then Return
        Dim nodo = SelectedNodes.Single
        Dim reference As New EntityRef() With {.Tipo = nodo.Tipo, .GroupIndex = nodo.GroupIndex}
        If Not LineSurfaceCopyOperations.CanCopy(_proyecto, reference) Then Return
        ' The default name depends on the source type: a line gets the "copy as surface" text, and
        ' any other type gets the "copy as line" text.
        Dim name = TranslateDrawView(If(reference.Tipo = TipoEntidad.Linea, "Menu.CopyAsSurface", "Menu.CopyAsLine"))
        Dim result = LineSurfaceCopyOperations.Copy(_proyecto, reference, name)
        ' Copy reports the type and index of the new entity, and the tree is rebuilt around it.
        RebuildTreeFromProyecto(result.Tipo, result.GroupIndex)
        MarkView3DForRefresh()
        _frm?.RefrescarDibujo()
        TryCast(Window.GetWindow(Me), MainWindow)?.RefreshAfterProjectChange(Me)
    End Sub

    Private Shared Function VertexExportText(key As String, ParamArray args As Object()) As String
        Return RMFreeCore.Localization.LocalizationService.T("LineVertexExport", key, args)
    End Function

    ' Writes the vertex CSV off the UI thread; the progress window shows the title meanwhile.
    Private Shared Function ExportVerticesWithProgressAsync(vertices As LineVertexExportOperations.Vertex(), headers As String(), path As String,
                                                            progress As IProgress(Of String), cancellation As System.Threading.CancellationToken) As System.Threading.Tasks.Task
        ' The title is reported before the work starts; the token is also passed to Task.Run, so a
        ' token that is already cancelled keeps the save from starting.
        progress?.Report(VertexExportText("Title"))
        Return Task.Run(Sub() LineVertexExportOperations.Save(vertices, path, headers, cancellation), cancellation)
    End Function

    Private Sub CtxNumberAndExportVertices_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        ' _numberingLine blocks a second export while one is in progress.
        If _numberingLine OrElse SelectedNodes.Count <> 1 Then Return
        Dim nodo = SelectedNodes.Single
        If nodo.Tipo <> TipoEntidad.Linea OrElse Not LineVertexExportOperations.Available(_proyecto, nodo.GroupIndex) Then Return
        Dim target = _proyecto
        Dim lineGroup = target.Lineas.Groups(nodo.GroupIndex)
        Dim owner = Window.GetWindow(Me)
        Dim defaultName = lineGroup.Name
        ' Each invalid file-name character is replaced with an underscore, so a group named "A/B"
        ' suggests "A_B_vertices".
        For Each invalidNameCharacter In IO.Path.GetInvalidFileNameChars()
            defaultName = defaultName.Replace(invalidNameCharacter, "_"c)
        Next
        Dim dialog As New SaveFileDialog() With {
            .Title = VertexExportText("Title"),
            .Filter = VertexExportText("Filter"),
            .DefaultExt = ".csv",
            .AddExtension = True,
            .OverwritePrompt = True,
            .FileName = defaultName & "_vertices"
        }
        ' Cancelling the save dialog returns before the busy flag is set.
        If Not dialog.ShowDialog(owner) Then Return
        _numberingLine = True
        Try
            ' The same captured vertex array is written to the file and later numbered, so the
            ' saved rows and the added numbers come from one snapshot.
            Dim vertices = LineVertexExportOperations.Capture(target, nodo.GroupIndex)
            Dim geometryRevision = target.GeometryRevision
            Dim headers() = {
                VertexExportText("Name"),
                VertexExportText("North"),
                VertexExportText("East"),
                VertexExportText("Elevation")
            }
            Dim progressDialog As New GeometryExportProgressWindow(
                Function(progress, cancellation) ExportVerticesWithProgressAsync(
                    vertices, headers, dialog.FileName, progress, cancellation),
                "LineVertexExport") With {.Owner = owner}
            progressDialog.ShowDialog()
            ' A failure caught by the progress window is rethrown here so the shared Catch shows
            ' it.
            If progressDialog.Failure IsNot Nothing Then Throw progressDialog.Failure
            ' A save that did not succeed and reported no failure ends quietly without adding
            ' numbers.
            If Not progressDialog.Succeeded Then Return
            ' This check runs after the file is written, so a change to the source can leave the
            ' file saved while no numbers are added.
            If target.IsDisposed OrElse Not ReferenceEquals(target, _proyecto) OrElse
                target.GeometryRevision <> geometryRevision OrElse
                Not LineVertexExportOperations.Available(target, nodo.GroupIndex) OrElse
                Not ReferenceEquals(lineGroup, target.Lineas.Groups(nodo.GroupIndex)) Then
                Throw New ArgumentException("SourceChanged")
            End If
            ' A bold 20-point black Arial note is the default, and the saved note preferences may
            ' change it.
            Dim style = _noteAppearancePreferences.Apply(
                New NoteEntity() With {.FontFamily = "Arial", .FontSize = 20, .Bold = True, .ColorArgb = Drawing.Color.Black.ToArgb()})
            LineVertexExportOperations.AddNumbers(
                target, vertices, VertexExportText("GroupName", lineGroup.Name),
                style, VertexExportText("Menu"))
            TryCast(owner, MainWindow)?.MostrarMensajeTemporal(
                VertexExportText("Saved", vertices.Length, dialog.FileName), 10)
        Catch ex As Exception
            ' The four known message keys are shown as localized text; any other exception message
            ' is shown as it is.
            Dim key = If({"Empty", "InvalidFormat", "InvalidGeometry", "SourceChanged"}.Contains(ex.Message),
                              VertexExportText(ex.Message), ex.Message)
            MessageBox.Show(owner, key, VertexExportText("Title"),
                            MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            _numberingLine = False
        End Try
    End Sub

    Private Sub CtxAdvancedImplicitLithology_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim mainWindow = TryCast(Window.GetWindow(Me), MainWindow)
        If mainWindow Is Nothing Then Exit Sub
        ' Only drillhole nodes are passed (the menu shows for drillhole selections); other selected
        ' types are ignored.
        mainWindow.OpenLithologyModel(SelectedNodes.Where(Function(n) n.Tipo = TipoEntidad.Sondeo).Select(Function(n) n.GroupIndex), True, True)
    End Sub

    Private Sub CtxRoofBaseModel_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim mainWindow = TryCast(Window.GetWindow(Me), MainWindow)
        If mainWindow Is Nothing Then Exit Sub
        ' Only drillhole group indices are passed, as in the lithology handlers.
        mainWindow.OpenRoofBaseModel(SelectedNodes.Where(Function(n) n.Tipo = TipoEntidad.Sondeo).Select(Function(n) n.GroupIndex))
    End Sub

    Private Sub CtxImplicitLithology_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim mainWindow = TryCast(Window.GetWindow(Me), MainWindow)
        If mainWindow Is Nothing Then Exit Sub
        ' The three lithology handlers differ only in the two flags: (True, True), (True, False)
        ' and (False, False).
        mainWindow.OpenLithologyModel(SelectedNodes.Where(Function(n) n.Tipo = TipoEntidad.Sondeo).Select(Function(n) n.GroupIndex), True, False)
    End Sub

    Private Sub CtxLithologyModel_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim mainWindow = TryCast(Window.GetWindow(Me), MainWindow)
        If mainWindow Is Nothing Then Exit Sub
        mainWindow.OpenLithologyModel(SelectedNodes.Where(Function(n) n.Tipo = TipoEntidad.Sondeo).Select(Function(n) n.GroupIndex), False, False)
    End Sub

    Private Sub OnLinearPreviewChanged(sender As FrmDraw, preview As Lines.LinearGeometryPreview)
        ' The handler acts on any new preview, but a cleared preview is handled only when it comes
        ' from the current owner, so one form clearing cannot wipe another form's preview.
        If preview IsNot Nothing OrElse sender Is _linearPreviewOwner Then
            _linearPreviewOwner = If(preview Is Nothing, Nothing, sender)
            For Each pane In _viewPanes
                ' With more than one pane, every 2D form except the sender shows the shared
                ' preview; the sender draws its own, and with one pane every form is cleared.
                pane.Form.SetSharedLinearPreview(If(_viewPaneCount > 1 AndAlso Not pane.Form Is sender, preview, Nothing))
                ' 3D viewports get the preview even in the sender's pane, and only once that
                ' pane's 3D view is ready.
                If pane.ThreeDReady Then pane.ThreeD.SetSharedLinearPreview(If(_viewPaneCount > 1, preview, Nothing))
            Next
        End If
    End Sub

    Public Shared Function MultiText(key As String) As String
        Return RMFreeCore.Localization.LocalizationService.T("MultipleViews", key)
    End Function

    Public ReadOnly Property FourViewsEnabled As Boolean
        Get
            Return _viewPaneCount = 4
        End Get
    End Property

    Public ReadOnly Property MultipleViewsVisible As Boolean
        Get
            ' A maximized pane counts as a single visible view even when two or four panes are
            ' configured.
            Return _viewPaneCount > 1 AndAlso Not _maximizedPane
        End Get
    End Property

    Public Function CreateMultipleViewPrintPage() As TechnicalPrintPage
        If Not MultipleViewsVisible Then Throw New InvalidOperationException(MultiText("MultipleViews"))
        ' The layout is forced first so that TranslatePoint and the actual sizes reflect current
        ' pane positions.
        UpdateLayout()
        Dim panels As New List(Of TechnicalPrintPanel)
        Try
            For Each pane In _viewPanes.Where(Function(p) p.Frame.Visibility = Visibility.Visible)
                Dim location = pane.Frame.TranslatePoint(New Point(0, 0), _multipleGrid)
                ' Bounds are measured relative to _multipleGrid, which also gives the page size.
                Dim bounds As New Drawing.RectangleF(CSng(location.X), CSng(location.Y), CSng(pane.Frame.ActualWidth), CSng(pane.Frame.ActualHeight))
                ' A pane prints its 3D viewport when that is visible, and otherwise wraps its 2D
                ' form's own print page.
                If pane.ThreeD.Visibility = Visibility.Visible Then panels.Add(pane.ThreeD.CreatePrintPanel(bounds)) Else panels.Add(New TechnicalPrintPanel(bounds, pane.Form.CreateTechnicalPrintPage()))
            Next
            Return New TechnicalPrintPage(New Drawing.SizeF(CSng(_multipleGrid.ActualWidth), CSng(_multipleGrid.ActualHeight)), panels)
        Catch
            For Each panel In panels
                panel.Dispose()
            Next
            Throw
        End Try
    End Function

    Public ReadOnly Property TwoViewsEnabled As Boolean
        Get
            Return _viewPaneCount = 2
        End Get
    End Property
    Public ReadOnly Property StackedViewsEnabled As Boolean
        Get
            Return _viewPaneCount = 2 AndAlso _stackedViews
        End Get
    End Property
    Public ReadOnly Property View3D As Viewport3DView
        Get
            ' When no active pane is set, the default 3D view is returned.
            Return If(_activePane Is Nothing, DefaultView3D, _activePane.ThreeD)
        End Get
    End Property
    Private ReadOnly Property Host2D As Forms.Integration.WindowsFormsHost
        Get
            Return If(_activePane Is Nothing, DefaultHost2D, _activePane.Host)
        End Get
    End Property

    Public Sub ToggleFourViews()
        ToggleViewPanes(4)
    End Sub
    Public Sub ToggleTwoViews()
        ToggleViewPanes(2)
    End Sub
    Public Sub ToggleStackedViews()
        ToggleViewPanes(2, True)
    End Sub

    Private Sub ToggleViewPanes(count As Integer, Optional stacked As Boolean = False)
        If _proyecto Is Nothing OrElse _frm Is Nothing Then Return
        If _viewPanes.Count = 0 Then CreateViewPanes()
        ' Asking again for the layout already shown restores one pane. For two panes the stacking
        ' must also match, so ToggleStackedViews while two side-by-side panes show switches them
        ' to stacked rather than back to one.
        Dim restore = _viewPaneCount = count AndAlso (count <> 2 OrElse _stackedViews = stacked)
        _viewPaneCount = If(restore, 1, count)
        _stackedViews = stacked
        _maximizedPane = False
        ' The active pane always stays in the two-pane pair, and the first other pane in
        ' _viewPanes becomes its partner.
        If _viewPaneCount = 2 AndAlso Not _twoViewPanes.Contains(_activePane) Then
            _twoViewPanes.Clear()
            _twoViewPanes.Add(_activePane)
            _twoViewPanes.Add(_viewPanes.First(Function(p) Not p Is _activePane))
        End If
        ArrangeViewPanes()
        SyncPaneSelector()
        RaiseEvent ActiveViewportChanged()
        ' After the layout changes, the first form still drawing linear geometry publishes its
        ' preview again.
        Dim linear = _viewPanes.Select(Function(p) p.Form).FirstOrDefault(Function(f) f.IsDrawingLinearGeometry)
        linear?.PublishLinearPreview()
    End Sub
End Class
