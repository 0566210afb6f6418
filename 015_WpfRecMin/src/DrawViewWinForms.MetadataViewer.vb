' Adds context-menu and property-panel handlers to the drawing view for note groups, pentahedral
' operations, pit optimization jobs and point-group display. Note edits come either from the modal
' NoteDialog or from the property rows built by BuildNoteProperties, and both end in
' NoteOperations.Update or UpdateAll on _proyecto, followed by a tree or interface refresh. Pit
' optimization state lives in CurrentPitJob, _pitApplied and _pitTimer. SetPitJob resets the
' applied flag, and UpdatePitPanel redraws the tracking strip, starts or stops the timer, and
' rebuilds the block views once after a saved job is dismissed. Point display changes are made on
' a clone of the group and submitted as a single command.
Imports System.Windows
Imports System.Windows.Controls
Imports GarmeRen

Partial Public Class DrawViewWinForms
    Inherits UserControl

#Region "Notas"

    ''' <summary>
    ''' Shows the dialog modally over the window hosting this control and copies the two app brushes
    ''' into the dialog's resources so it follows the owner's theme. With no hosting window the
    ''' owner is Nothing and no brushes are copied. Returns True only when ShowDialog returns True,
    ''' so cancel or close gives False.
    ''' </summary>
    Private Function ShowNoteDialog(dialog As NoteDialog) As Boolean
        Dim owner = Window.GetWindow(Me)
        dialog.Owner = owner
        If owner IsNot Nothing Then
            For Each key In {"AppBackgroundBrush", "AppForegroundBrush"}
                dialog.Resources(key) = owner.FindResource(key)
            Next
        End If
        Return dialog.ShowDialog() = True
    End Function

    Private Sub CtxEditarNota_Click(sender As Object, e As RoutedEventArgs)

        ' Acts only when exactly one node is selected and it is a note; otherwise tag is Nothing
        ' and nothing happens.
        Dim tag = If(SelectedNodes.Count = 1, SelectedNodes.Single, Nothing)
        If tag IsNot Nothing AndAlso
           tag.Tipo = GarmeRen.TipoEntidad.Nota Then
            Dim group = _proyecto.Notas.Groups(tag.GroupIndex)
            ' Deleted or inactive groups are not edited and nothing is refreshed.
            If Not group.Deleted AndAlso group.Active Then
                ' Opens one dialog per note in the group, in order; for example, StartIndex 4 with
                ' Count 3 visits notes 4, 5 and 6. Cancelling any dialog ends the loop, but
                ' updates already issued for earlier notes remain.
                For i = group.StartIndex To group.StartIndex + group.Count - 1

                    Dim note = _proyecto.Notas.Notes(i)
                    ' When the group colour applies, it is copied into the note before the dialog
                    ' opens, so the dialog starts from the colour that is actually drawn.
                    If group.UseGroupColor Then note.ColorArgb = group.ColorArgb
                    Dim dialog = New NoteDialog(group.Name, note, _noteAppearancePreferences, , group.Count)

                    If Not ShowNoteDialog(dialog) Then
                        Exit For
                    End If

                    ' Apply to all sends the common changes for the whole group as one command and
                    ' ends the loop, so the remaining notes get no dialog of their own.
                    If dialog.ApplyToAll Then
                        MelviLor.NoteOperations.UpdateAll(_proyecto, tag.GroupIndex, i, dialog.Note, dialog.ReadCommonChanges, NoteDialog.T("ApplyAllCommand"))
                        Exit For

                    End If

                    MelviLor.NoteOperations.Update(_proyecto, tag.GroupIndex, i, dialog.NoteName, dialog.Note, NoteDialog.T("Edit"))

                Next

                ' Runs after the loop even when the first dialog was cancelled.
                RebuildTreeFromProyecto()
                Frm?.RefrescarDibujo()
            End If
        End If

    End Sub

#End Region

#Region "Datos"

    ''' <summary>
    ''' Builds the property-panel rows for a note group: an optional group Active switch, then, for
    ''' each note, rows for Text, Font, Size, Bold, Italic, Transparent, Outline, Colour and
    ''' Background. Every row's apply delegate routes back to ChangeTreeNote with the group index
    ''' and that note's own index.
    ''' </summary>
    Private Function BuildNoteProperties(item As MelviLor.DrawItem) As IEnumerable(Of PropVM)
        Dim result As New List(Of PropVM)
        ' The Active row is added only when the tree does not already show the active state. It
        ' passes note index -1 because it targets the group, not a note.
        If Not _showActiveInTree Then
            Dim groupIndex = item.Key.GroupIndex
            Dim activeProp As New PropVM With {.Name = TranslateDrawView("Property.Active"), .IsBooleanEditor = True, .BoolValue = _proyecto.Notas.Groups(groupIndex).Active}
            activeProp.ApplyBooleanToModel = Sub(value) ChangeTreeNote(groupIndex, -1, "Active", value)
            result.Add(activeProp)
        End If
        Dim noteGroupIndex = item.Key.GroupIndex
        Dim group = _proyecto.Notas.Groups(noteGroupIndex)
        For i = group.StartIndex To group.StartIndex + group.Count - 1

            ' noteIndex is a fresh copy on each iteration, so each lambda below captures its own
            ' note rather than the final loop value.
            Dim noteIndex = i
            Dim note = _proyecto.Notas.Notes(noteIndex)
            Dim change As Action(Of String, Object) = Sub(name, value) ChangeTreeNote(noteGroupIndex, noteIndex, name, value)

            For Each key In {"Text", "Font"}
                Dim prop As New PropVM
                prop.Name = NoteDialog.T(key)
                prop.IsTextEditor = True
                prop.IsMultilineEditor = key = "Text"
                prop.SelectedStringValue = If(key = "Text", note.Text, note.FontFamily)
                ' Rows of an inactive group are shown but disabled, and ChangeTreeNote also drops
                ' edits to such groups.
                prop.IsEnabled = group.Active
                prop.ApplyStringToModel = Sub(value) change(key, value)
                result.Add(prop)
            Next

            ' The range 1 to 512 matches the clamp applied in ChangeTreeNote.
            Dim sizeProp As New PropVM With {
                    .Name = NoteDialog.T("Size"),
                    .IsNumericEditor = True,
                    .NumericValue = note.FontSize,
                    .NumericMinimum = 1,
                    .NumericMaximum = 512,
                    .NumericDecimals = 1,
                    .IsEnabled = group.Active
                }
            sizeProp.ApplyNumericToModel = Sub(value) change("Size", value)
            result.Add(sizeProp)

            For Each key In {"Bold", "Italic", "Transparent"}
                ' Transparent reads True when the background alpha is zero. It can be changed only
                ' when the note's outline is not None.
                Dim prop As New PropVM With {
                    .Name = NoteDialog.T(key),
                    .IsBooleanEditor = True,
                    .BoolValue = If(key = "Bold", note.Bold, If(key = "Italic", note.Italic, System.Drawing.Color.FromArgb(note.BackgroundArgb).A = 0)),
                    .IsEnabled = group.Active AndAlso (key <> "Transparent" OrElse note.Outline <> GarmeRen.NoteOutline.None)
                }
                prop.ApplyBooleanToModel = Sub(value) change(key, value)
                result.Add(prop)
            Next

            Dim outline As New PropVM With {
                    .Name = NoteDialog.T("Outline"),
                    .IsSelectionEditor = True,
                    .SelectedIntegerValue = CInt(note.Outline),
                    .IsEnabled = group.Active
                }
            ' Adds one option per NoteOutline member, labelled by a key built from its integer
            ' value; for example, value 2 uses the key Outline2.
            For Each value As GarmeRen.NoteOutline In [Enum].GetValues(GetType(GarmeRen.NoteOutline))
                outline.Options.Add(New PropOptionVM With {.Value = CInt(value), .DisplayName = NoteDialog.T("Outline" & CInt(value))})
            Next
            outline.ApplyIntegerToModel = Sub(value) change("Outline", value)
            result.Add(outline)

            For Each key In {"Colour", "Background"}
                ' A zero-alpha background counts as transparent. In that case the Background row
                ' shows the preferred background colour and is disabled, and it is also disabled
                ' when the note has no outline.
                Dim currentColor = System.Drawing.Color.FromArgb(note.BackgroundArgb)
                Dim background = currentColor.A = 0
                Dim prop As New PropVM With {
                    .Name = NoteDialog.T(key),
                    .IsColorEditor = True,
                    .ColorArgb = If(key = "Colour", If(group.UseGroupColor, group.ColorArgb, note.ColorArgb), If(background, _noteAppearancePreferences.Background(), note.BackgroundArgb)),
                    .IsEnabled = group.Active AndAlso (key = "Colour" OrElse (note.Outline <> GarmeRen.NoteOutline.None AndAlso Not background))
                }
                prop.ApplyColorToModel = Sub(value) change(key, value)
                result.Add(prop)
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Applies one edited property to a note, records it through NoteOperations.Update, then
    ''' refreshes the interface. key is expected to be one of the names used in BuildNoteProperties;
    ''' any other key still issues an update with no field changed.
    ''' </summary>
    Private Sub ChangeTreeNote(groupIndex As Integer, noteIndex As Integer, key As String, value As Object)
        If _proyecto Is Nothing OrElse _proyecto.IsDisposed Then Return
        ' The group's Active editor passes note index -1: it changes the group, active or not.
        If key = "Active" Then
            MelviLor.ProyectoGeom.GroupEditService.ChangeProperty(_proyecto, TipoEntidad.Nota, {groupIndex}, Function(g) g.Active, Sub(g, v) g.Active = v, CBool(value), TranslateDrawView("Command.ChangeActiveState"))
            RefreshProjectInterface()
            Return
        End If

        Dim group = _proyecto.Notas.Groups(groupIndex)
        ' Edits to a deleted or inactive group are dropped without any refresh.
        If group.Deleted OrElse Not group.Active Then Return
        Dim note = _proyecto.Notas.Notes(noteIndex)
        Dim preferences = _noteAppearancePreferences
        ' The group colour is copied into the note here so that the update stores the colour that
        ' is actually drawn.
        If group.UseGroupColor Then note.ColorArgb = group.ColorArgb
        Select Case key
            Case "Text"
                ' Blank text is refused: only the interface is refreshed and no update is issued.
                If String.IsNullOrWhiteSpace(CStr(value)) Then
                    RefreshProjectInterface()
                    Return
                End If
                note.Text = CStr(value)
            Case "Font"
                ' A blank font name falls back to Arial; any other name is trimmed.
                note.FontFamily = If(String.IsNullOrWhiteSpace(CStr(value)), "Arial", CStr(value).Trim)
            Case "Size"
                ' For example, 0.5 becomes 1 and 600 becomes 512.
                note.FontSize = Clamp(CDbl(value), 1.0, 512.0)
            Case "Bold"
                note.Bold = CBool(value)
            Case "Italic"
                note.Italic = CBool(value)
            Case "Outline"
                note.Outline = CType(CInt(value), GarmeRen.NoteOutline)
            Case "Transparent"
                ' Turning Transparent off restores the preferred background colour, not the note's
                ' previous one.
                note.BackgroundArgb = If(CBool(value), 0, preferences.Background())
            Case "Colour"
                note.ColorArgb = CInt(value)
            Case "Background"
                ' Forces full alpha, so &H00336699 becomes &HFF336699 and a chosen background is
                ' never read as transparent.
                note.BackgroundArgb = CInt(value) Or &HFF000000
        End Select
        MelviLor.NoteOperations.Update(_proyecto, groupIndex, noteIndex, group.Name, note, NoteDialog.T("Edit"))
        ' Outline and background choices are saved as preferences for later notes. IO and access
        ' errors during the save are swallowed, so the note edit itself still stands.
        If key = "Outline" OrElse key = "Transparent" OrElse key = "Background" Then
            Try
                ' When the note is transparent, the current preferred colour is passed back
                ' unchanged and the transparent flag is set.
                preferences.Save(note.Outline, If(note.BackgroundArgb = 0, preferences.Background(), note.BackgroundArgb), note.BackgroundArgb = 0)
            Catch ex2 As IO.IOException
            Catch ex2 As UnauthorizedAccessException
            End Try
        End If
        RefreshProjectInterface()
    End Sub

#End Region

#Region "Pentahedral"

    ''' <summary>
    ''' Returns a PNG of the 3D scene from View3D when it is visible, otherwise from Frm; the result
    ''' is Nothing when Frm is Nothing.
    ''' </summary>
    Public Function CapturePdf3DPreview() As Byte()
        If View3D.Visibility = Visibility.Visible Then
            Return View3D.CaptureScenePreviewPng()
        End If

        Return Frm?.CaptureScenePreviewPng()
    End Function

    Private Sub CtxPentahedral_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim tags = SelectedNodes.ToArray
        ' Works only with a single selected node. The clicked menu item's Tag holds the integer
        ' item passed to OpenPentahedral.
        If tags.Length <> 1 Then Return
        Dim entity As EntityRef
        entity.Tipo = tags(0).Tipo
        entity.GroupIndex = tags(0).GroupIndex
        If MelviLor.PentahedralOperations.Available(_proyecto, entity) Then
            ' Any exception while opening is shown as an information message instead of
            ' propagating.
            Try
                Dim item = CInt(DirectCast(sender, MenuItem).Tag)
                TryCast(Window.GetWindow(Me), MainWindow)?.OpenPentahedral(entity, item)
            Catch ex As Exception
                MessageBox.Show(Window.GetWindow(Me), ex.Message, PentahedralDialog.T("Title"), MessageBoxButton.OK, MessageBoxImage.Information)
            End Try
        End If
    End Sub

#End Region

#Region "Pit optimization"

    ''' <summary>
    ''' Must run once during setup so the tracking panel attaches on Loaded, detaches on Unloaded,
    ''' and timer ticks reach OnPitTimerTick.
    ''' </summary>
    Private Sub InitializePitTracking()
        AddHandler Loaded, AddressOf AttachPitPanel
        AddHandler Unloaded, AddressOf DetachPitPanel
        AddHandler _pitTimer.Tick, AddressOf OnPitTimerTick
    End Sub

    Public Property CurrentPitJob As PitJob
        Get
            Return _CurrentPitJob
        End Get
        Set(value As PitJob)
            _CurrentPitJob = value
        End Set
    End Property

    Public Sub SetPitJob(job As PitJob)
        CurrentPitJob = job
        ' Clearing _pitApplied lets the one-time view rebuild in UpdatePitPanel run again for the
        ' new job.
        _pitApplied = False
        UpdatePitPanel()
    End Sub

    Private Sub UpdatePitPanel()
        If _proyecto Is Nothing Then Return
        ' otherTab is True when PitJob.Locks reports the project as locked. The workspace is also
        ' disabled while BackgroundCalculation locks the project.
        Dim otherTab = PitJob.Locks(_proyecto)
        pitWorkspace.IsEnabled = Not otherTab AndAlso Not BackgroundCalculation.Locks(_proyecto)
        Dim job As PitJob = CurrentPitJob
        ' With no job, the strip is shown only to report a lock, with the open and cancel buttons
        ' hidden.
        If job Is Nothing Then
            pitTracking.Visibility = If(otherTab, Visibility.Visible, Visibility.Collapsed)
            pitTrackingText.Text = If(otherTab, PitText.T("OtherTab"), "")
            pitTrackingOpen.Visibility = Visibility.Collapsed
            pitTrackingCancel.Visibility = Visibility.Collapsed
            Return
        End If
        pitTracking.Visibility = Visibility.Visible
        ' Elapsed time is appended only while the job runs; for example, a job started 75 seconds
        ' ago shows 00:01:15.
        pitTrackingText.Text = job.Group.Name & " · " & job.Status &
                               If(job.Running, " · " & (Date.Now - job.Started).ToString("hh\:mm\:ss"), "")
        pitTrackingProgress.IsIndeterminate = job.Indeterminate
        pitTrackingProgress.Value = job.Percent
        pitTrackingProgress.Visibility = If(job.Running, Visibility.Visible, Visibility.Collapsed)
        ' Open is shown while a result exists and has not been dismissed. Dismiss is shown once
        ' the job has stopped and it was either dismissed or produced no result.
        pitTrackingOpen.Visibility = If(job.Result IsNot Nothing AndAlso Not job.Dismissed, Visibility.Visible, Visibility.Collapsed)
        pitTrackingCancel.Visibility = If(job.Running, Visibility.Visible, Visibility.Collapsed)
        pitTrackingDismiss.Visibility = If(Not job.Running AndAlso (job.Dismissed OrElse job.Result Is Nothing), Visibility.Visible, Visibility.Collapsed)
        ' The timer runs only while the job runs, which keeps the elapsed time and progress
        ' current.
        If job.Running Then
            _pitTimer.Start()
        Else
            _pitTimer.Stop()
        End If
        ' Applies a saved result to the tree and views exactly once; _pitApplied stops repeat
        ' rebuilds on later timer ticks or panel updates.
        If job.Saved AndAlso job.Dismissed AndAlso Not _pitApplied Then
            _pitApplied = True
            RebuildTreeFromProyecto(TipoEntidad.Bloque, job.GroupIndex)
            RefreshProjectInterface()
            Refresh2DAfterGeometryChange()
            MarkView3DForRefresh()
        End If

    End Sub

    Private Sub CtxPitOptimization_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        Dim tags = SelectedNodes.ToArray
        ' Requires a single block node that CanOptimizePitNode accepts, with no existing pit lock
        ' on the project.
        If tags.Length <> 1 OrElse Not CanOptimizePitNode(tags(0)) OrElse PitJob.Locks(_proyecto) Then Return
        ' Only one non-modal dialog is kept open, and a repeat request just brings it forward.
        ' ClearPitDialog is attached to run when the dialog closes.
        If _pitDialog IsNot Nothing Then
            _pitDialog.Activate()
            Return
        End If
        _pitDialog = New PitOptimizationDialog(Me, tags(0).GroupIndex) With {.Owner = Window.GetWindow(Me)}
        AddHandler _pitDialog.Closed, AddressOf ClearPitDialog
        _pitDialog.Show()
    End Sub

    Private Function CanOptimizePitNode(node As NodeVM) As Boolean
        ' Accepts only block nodes whose group index is in range, whose group is not deleted, and
        ' whose group holds at least one item.
        If _proyecto Is Nothing OrElse _proyecto.IsDisposed OrElse node Is Nothing OrElse node.Tipo <> TipoEntidad.Bloque Then
            Return False
        End If
        Dim index = node.GroupIndex
        Return index >= 0 AndAlso index < _proyecto.Bloques.Groups.Count AndAlso
               Not _proyecto.Bloques.Groups(index).Deleted AndAlso _proyecto.Bloques.Groups(index).Count > 0
    End Function

    Private Sub PitTrackingOpen_Click(sender As Object, e As RoutedEventArgs)
        CurrentPitJob?.ShowResult()
    End Sub

    Private Sub PitTrackingCancel_Click(sender As Object, e As RoutedEventArgs)
        CurrentPitJob?.Cancel()
    End Sub

    Private Sub PitTrackingDismiss_Click(sender As Object, e As RoutedEventArgs)
        ' A running job cannot be dismissed. Dismissing a stopped job drops the job reference and
        ' hides the strip.
        If CurrentPitJob IsNot Nothing AndAlso Not CurrentPitJob.Running Then
            CurrentPitJob = Nothing
            pitTracking.Visibility = Visibility.Collapsed
        End If
    End Sub

#End Region

#Region "Point filters"

    Private Sub CtxPointFieldFilter_Click(sender As Object, e As RoutedEventArgs)
        e.Handled = True
        ' Needs exactly one selected node, and it must be a point node.
        If SelectedNodes.Count <> 1 OrElse SelectedNodes.Single.Tipo <> TipoEntidad.Punto Then Return
        TryCast(Window.GetWindow(Me), MainWindow)?.StartPointFieldFilter(Me, SelectedNodes.Single.GroupIndex)
    End Sub

    Private Shared Function PT(key As String) As String
        Return RMFreeCore.Localization.LocalizationService.T("PointFields", key)
    End Function

    ''' <summary>
    ''' Changes a point group's display by cloning it, letting change edit the clone, and submitting
    ''' the clone with its loaded legend as one PointAppearanceCommand through EjecutarComando.
    ''' </summary>
    Private Sub ChangePointDisplay(index As Integer, change As Action(Of PointGroup))
        If _proyecto Is Nothing OrElse _proyecto.IsDisposed Then Return
        Dim group = MelviLor.PointAppearanceCommand.Clone(_proyecto.Puntos.Groups(index))
        change(group)
        ' The legend is loaded by name from the app draw path; an empty name gives Nothing without
        ' any load attempt.
        Dim legend = If(String.IsNullOrEmpty(group.ColorLegendName), Nothing, RMFreeCore.IO.Xml.LegendsXmlReader.LoadLegendDefinition(
                        RMFreeCore.Common.RecMinPaths.AppDrawPath, group.ColorLegendName))
        ' If a named legend cannot be loaded and the colour field changed, the legend is dropped and
        ' the group colour is used. With the same field, the legend name is kept even if it cannot
        ' be loaded.
        If legend Is Nothing AndAlso Not String.IsNullOrEmpty(group.ColorLegendName) AndAlso
           Not String.Equals(group.ColorFieldName, _proyecto.Puntos.Groups(index).ColorFieldName, StringComparison.OrdinalIgnoreCase) Then
            group.ColorLegendName = ""
            group.UseGroupColor = True
        End If
        ' legend may still be Nothing here and is passed to the command as is.
        _proyecto.EjecutarComando(New MelviLor.PointAppearanceCommand(_proyecto, index, group, PT("Command"), legend))
        RefreshProjectInterface()
    End Sub

#End Region

End Class
