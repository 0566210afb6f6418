' Lets the lithology model dialog keep, restore, edit and convert implicit interval links, each of
' which joins an interval in one borehole to an interval in another. Links are held per category:
' the live list `_intervalLinks` belongs to `_linkCategory`, and the lists of other categories are
' parked in `_linksByCategory`. Remembered links come from preferences once and are reapplied only
' when they still match the current samples and contacts. Applied entries are tracked in
' `_consumedLinkMemory`, so saving writes the live links plus only the remembered entries that
' were never applied. `_changingLink` stops list and text-box events from re-entering while the
' code itself rewrites those controls.
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MelviLor
Imports GalvaRo
Imports GalvaRo.Blocks
Imports GalvaRo.Surfaces
Imports GarmeRen

Partial Public Class LithologyModelDialog
    Inherits ParameterWindow

    Private Sub RestoreRememberedImplicitLinks()

        ' `Length` is used as a Boolean here, so an empty category key skips the restore. The
        ' memory is read from preferences only once and then cached.
        If _implicitMode AndAlso _manualCategoryKey.Length Then
            If _linkMemory Is Nothing Then _linkMemory = _preferences.ReadIntervalLinks()
            ' Entries already applied are left out, so calling this again after a category switch
            ' does not add the same remembered link twice.
            Dim remember() = _linkMemory.Links.Where(
                Function(item) item IsNot Nothing AndAlso Not _consumedLinkMemory.Contains(item) AndAlso
                    String.Equals(item.CategoryKey, _manualCategoryKey, StringComparison.OrdinalIgnoreCase)).ToArray()
            If remember.Length Then
                ' Holes are grouped by identity, not keyed directly, so that two selected holes
                ' sharing one identity can be found. Links that touch such a hole are skipped
                ' further down.
                Dim holeById = SelectedHoles().GroupBy(Function(h) LinkHoleIdentity(h)).ToDictionary(Function(g) g.Key, Function(g) g.ToArray())
                Dim sampleGroups = _samples.ToLookup(Function(s) s.BoreholeKey)
                ' The plain category follows the first NUL character of the key. With no NUL,
                ' `IndexOf` returns -1 and `Substring(0)` keeps the whole key.
                Dim pos = _manualCategoryKey.IndexOf(ChrW(0))
                Dim category = _manualCategoryKey.Substring(pos + 1)
                ' These samples carry the current contacts. Each restored link is resolved against
                ' them, so stored paths and contacts can be checked against the present data.
                Dim samples = LithologyModelOperations.CaptureImplicit(_project,
                    SelectedHoles, FieldName, category)
                Dim restored = 0
                For Each item In remember
                    Try
                        Dim link = item.Link
                        ' Skips entries that are incomplete, whose stored paths have fewer than
                        ' two points, or whose holes are missing from the selection or ambiguous.
                        If link Is Nothing OrElse link.First Is Nothing OrElse link.Second Is Nothing OrElse
                           (link.FirstPath IsNot Nothing AndAlso link.FirstPath.Length < 2) OrElse
                           (link.SecondPath IsNot Nothing AndAlso link.SecondPath.Length < 2) OrElse
                           item.FirstHole Is Nothing OrElse item.SecondHole Is Nothing OrElse
                           Not holeById.ContainsKey(item.FirstHole) OrElse Not holeById.ContainsKey(item.SecondHole) OrElse
                           holeById(item.FirstHole).Length <> 1 OrElse holeById(item.SecondHole).Length <> 1 Then Continue For
                        ' A link that fails validation throws `ArgumentException`, which the
                        ' `Catch` below swallows, so only that one entry is dropped.
                        ImplicitIntervalLinks.Validate(link)
                        Dim matchInterval = Function(interval As LithologySegment,
                                                     borehole As String) As LithologySegment
                                                If interval Is Nothing Then Return Nothing
                                                ' Indexing a lookup with an absent key yields an
                                                ' empty sequence, so a borehole with no samples
                                                ' gives `Nothing` rather than an error.
                                                Return sampleGroups(borehole).FirstOrDefault(
                                                    Function(candidate) interval.Matches(candidate))
                                            End Function
                        Dim firstInterval = matchInterval(link.First, item.FirstHole)
                        Dim secondInterval = matchInterval(link.Second, item.SecondHole)
                        If firstInterval Is Nothing OrElse secondInterval Is Nothing Then Continue For
                        ' The link is rebuilt on the current sample intervals. Fractions,
                        ' thickness and local range are copied, but paths and contacts come from
                        ' resolving it again.
                        Dim restoredLink = New ImplicitIntervalLink(firstInterval, link.FirstFraction,
                            secondInterval, link.SecondFraction, link.Thickness) With {.LocalRange = link.LocalRange}
                        restoredLink = ImplicitIntervalLinks.ResolveContacts({restoredLink}, samples)(0)
                        ' If the resolved path or any contact differs from the stored one, the
                        ' underlying data has changed since saving, and the entry is left
                        ' unapplied.
                        If link.FirstPath IsNot Nothing AndAlso
                           Not link.FirstPath.SequenceEqual(restoredLink.FirstPath) Then Continue For
                        If link.SecondPath IsNot Nothing AndAlso
                           Not link.SecondPath.SequenceEqual(restoredLink.SecondPath) Then Continue For
                        If link.FirstStartContact <> restoredLink.FirstStartContact OrElse
                           link.FirstEndContact <> restoredLink.FirstEndContact OrElse
                           link.SecondStartContact <> restoredLink.SecondStartContact OrElse
                           link.SecondEndContact <> restoredLink.SecondEndContact Then Continue For
                        ' The entry is marked as applied before the duplicate check, so a link
                        ' already in the list still removes its entry from the memory written on
                        ' save.
                        _consumedLinkMemory.Add(item)
                        If _intervalLinks.Any(Function(existing) ReferenceEquals(existing, restoredLink) OrElse
                            restoredLink.Equals(existing)) Then Continue For
                        _intervalLinks.Add(restoredLink)
                        restored += 1
                    Catch ex As ArgumentException
                    End Try
                Next
                If restored Then
                    ' The remembered ellipsoid mode is only pushed into the combo box while
                    ' `_updating` is set.
                    If _updating Then _ellipsoidMode.SelectedIndex = If(_linkMemory.UseLocalEllipsoids, 1, 0)
                    ' Passing -1 rebuilds the list with nothing selected.
                    RefreshImplicitLinks(-1)
                End If
            End If
        End If
    End Sub

    Private Sub SaveRememberedImplicitLinks()
        ' Saves only when links were edited or some remembered entry was applied. Otherwise the
        ' stored memory already matches.
        If _implicitMode AndAlso (_linksEdited OrElse _consumedLinkMemory.Count) AndAlso
           Not _project.IsDisposed AndAlso Not _project.Sondeos Is Nothing Then
            Try
                ' The copy keeps the case-insensitive key comparison, and the live list replaces
                ' the parked copy for the current category, which may be stale.
                Dim links = New Dictionary(Of String, List(Of ImplicitIntervalLink))(
                    _linksByCategory, StringComparer.OrdinalIgnoreCase)
                If _linkCategory.Length > 0 Then links(_linkCategory) = _intervalLinks.ToList()
                Dim memory = New ImplicitLinkMemory With {
                    .UseLocalEllipsoids = _ellipsoidMode.SelectedIndex = 1,
                    .LastCategoryKey = _manualCategoryKey}
                For Each pair In links
                    For Each link In pair.Value
                        Dim rememberedLink = RememberLink(pair.Key, link)
                        ' `RememberLink` can return `Nothing`; such links are left out of the
                        ' memory.
                        If rememberedLink IsNot Nothing Then memory.Links.Add(rememberedLink)
                    Next
                Next
                If _linkMemory IsNot Nothing Then
                    ' Entries never applied are carried forward unchanged, so links for other
                    ' holes or categories survive. Applied ones are dropped, because their live
                    ' links were written above, or were deleted by the user.
                    memory.Links.AddRange(_linkMemory.Links.Where(
                        Function(item) item IsNot Nothing AndAlso Not _consumedLinkMemory.Contains(item)))
                End If
                _preferences.SaveIntervalLinks(memory)
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException _
                OrElse TypeOf ex Is ArgumentException
                Trace.WriteLine("Implicit interval link preferences: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub CreateImplicitLinkContextMenu()
        Localize(_linkToNode, HeaderedItemsControl.HeaderProperty, "LithologyModel",
            "ImplicitLinkToNode")
        Localize(_linkToNode, ToolTipProperty, "LithologyModel", "ImplicitLinkToNodeHint")
        Dim menu = New ContextMenu()
        menu.Items.Add(_linkToNode)
        _linkList.ContextMenu = menu
        ' Right-clicking selects the list item under the mouse before the menu opens, so the
        ' conversion acts on the clicked link and not the previous selection.
        AddHandler _linkList.PreviewMouseRightButtonDown, Sub(sender, e)
                                                              Dim item = TryCast(ItemsControl.ContainerFromElement(
                                                                  _linkList, TryCast(e.OriginalSource, DependencyObject)), ListBoxItem)
                                                              If item IsNot Nothing Then item.IsSelected = True
                                                          End Sub
        AddHandler _linkList.ContextMenuOpening, Sub() UpdateMenu()
        AddHandler _linkToNode.Click, Sub() ConvertImplicitLinkToNode()
    End Sub

    Private Function CanConvertImplicitLink() As Boolean
        ' Conversion needs an active dialog, a live project, no running cancellable operation, a
        ' valid range entry, local-ellipsoid mode (index 1) and a selection inside the list.
        Return _active AndAlso Not _project.IsDisposed AndAlso
            _cancellation Is Nothing AndAlso Not _invalidLinkRange AndAlso
            _ellipsoidMode.SelectedIndex = 1 AndAlso
            _linkList.SelectedIndex >= 0 AndAlso _linkList.SelectedIndex < _intervalLinks.Count
    End Function

    Private Sub ConvertImplicitLinkToNode()
        If Not CanConvertImplicitLink() Then Return
        Try
            Dim link = _intervalLinks(_linkList.SelectedIndex)
            Dim built = link
            Dim options = ReadOptions(False)
            ' Building the definition first makes an invalid link or option set fail with
            ' `ArgumentException` before any project change is made.
            Dim definition = ImplicitLocalEllipsoids.
                FromLink(link, options, "").Definition
            Dim current = LithologyModelOperations.Capture(_project,
                SelectedHoles, FieldName)
            ImplicitIntervalLinks.ValidateAnchors({link}, current, link.First.Category)
            Dim samples = LithologyModelOperations.CaptureImplicit(_project,
                SelectedHoles, FieldName, link.First.Category)
            ' Contacts are resolved again against fresh samples. If the link's start or end moved,
            ' the source data changed and the conversion stops.
            link = ImplicitIntervalLinks.ResolveContacts({link}, samples)(0)
            ' The exception message is a resource key, which the `Catch` below shows in the status
            ' bar.
            If Not (link.Start.Equals(built.Start) AndAlso link.End.Equals(built.End)) Then Throw New ArgumentException("ImplicitLinkSourceChanged")
            Dim nodeName = T("ImplicitLinkNodeName", link.First.Category, link.First.Borehole,
                link.Second.Borehole)
            Dim existing = _project.Triangulos.Groups.Select(Function(g) g.Name).
                ToHashSet(StringComparer.OrdinalIgnoreCase)
            Dim baseName = nodeName
            Dim suffix = 2
            ' Numbering starts at 2: if "X" and "X (2)" already exist, the new node becomes "X
            ' (3)". Names are compared without regard to case.
            Do While existing.Contains(nodeName)
                nodeName = baseName & " (" & suffix & ")"
                suffix += 1
            Loop
            Dim remember = RememberLink(_linkCategory, link)
            ' The command receives the remembered form of the link and its list position.
            Dim command = New LinkNodeConversionCommand(Me, remember, _linkList.SelectedIndex)
            ' The index returned by `Apply` is passed to `_refresh`.
            Dim index = EllipsoidOperations.Apply(_project, definition, nodeName, -1, command)
            _refresh.Invoke(index)
            Localize(_status, TextBlock.TextProperty, "LithologyModel",
                "ImplicitLinkNodeCreated", nodeName)
        Catch ex As ArgumentException
            Localize(_status, TextBlock.TextProperty,
                "LithologyModel", ex.Message)
        End Try
    End Sub

    Private Shared Function SameRememberedLink(a As RememberedImplicitLink,
                                               b As RememberedImplicitLink) As Boolean
        ' Links in different categories never match, whatever their holes.
        If Not String.Equals(a.CategoryKey, b.CategoryKey,
            StringComparison.OrdinalIgnoreCase) Then Return False
        ' Matches when the holes and endpoints are the same in the same order, or when the link
        ' was stored reversed. For example, A→B with start S and end E equals B→A with start E and
        ' end S.
        If a.FirstHole = b.FirstHole AndAlso a.SecondHole = b.SecondHole AndAlso
           a.Link.Start.Equals(b.Link.Start) AndAlso a.Link.End.Equals(b.Link.End) Then Return True
        Return a.FirstHole = b.SecondHole AndAlso a.SecondHole = b.FirstHole AndAlso
            a.Link.Start.Equals(b.Link.End) AndAlso a.Link.End.Equals(b.Link.Start)
    End Function

    Private Sub CreateImplicitLinksSettings()

        BeginWorkspaceSection("Links")
        Label(_settings, "ImplicitLinks")

        Dim joinButton = Localized(New Button With {
            .Padding = New Thickness(6),
            .Margin = New Thickness(0, 3, 0, 3)}, ContentControl.ContentProperty,
            "LithologyModel", "ImplicitJoinIntervals")
        AddHandler joinButton.Click, Sub() JoinImplicitIntervals()
        _settings.Children.Add(joinButton)
        _linkHint.SetResourceReference(TextBlock.ForegroundProperty, "AppForegroundBrush")
        _settings.Children.Add(_linkHint)
        _settings.Children.Add(_linkList)
        Label(_settings, "ImplicitLinkRange")
        _settings.Children.Add(_linkRange)
        Label(_settings, "ImplicitLinkRangeHint")
        AddHandler _linkRange.TextChanged, Sub() EditImplicitLinkRange()
        UpdateLocalEllipsoidSettings()
        Dim row = New WrapPanel()
        ' `False` builds the delete-selected button and `True` builds the clear-all button.
        ' Copying into `remove` gives each click handler its own value.
        For Each clear In {False, True}
            Dim remove = clear
            Dim action = Localized(New Button With {
                .Padding = New Thickness(5),
                .Margin = New Thickness(2)}, ContentControl.ContentProperty,
                "LithologyModel", If(remove, "ImplicitClearLinks",
                "ImplicitDeleteLink"))
            AddHandler action.Click, Sub(sender, e) RemoveImplicitLink(remove)
            row.Children.Add(action)
        Next
        _settings.Children.Add(row)
        CreateImplicitLinkContextMenu()
        AddHandler _linkList.SelectionChanged, Sub()
                                                   ' Selection changes raised while the list is being
                                                   ' rebuilt are ignored. `RefreshImplicitLinks`
                                                   ' updates the range editor once it has finished.
                                                   If Not _changingLink Then UpdateImplicitLinkRangeEditor()
                                               End Sub
        AddHandler _linkThickness.TextChanged, Sub() UpdateImplicitLink(False)
        ' The Delete key removes only the selected link, and the event is marked handled so the
        ' list does not process it further.
        AddHandler _linkList.PreviewKeyDown, Sub(sender, e)
                                                   If e.Key = Key.Delete Then
                                                       RemoveImplicitLink(False)
                                                       e.Handled = True
                                                   End If
                                               End Sub
        AddHandler _controlAction.SelectionChanged, Sub() UpdateControlAction()
    End Sub

    Private Sub SwitchImplicitLinksCategory()
        ' Nothing happens when the category is unchanged, so unsaved edits in the live list are
        ' never overwritten by the parked copy.
        If Not String.Equals(_linkCategory, _manualCategoryKey,
            StringComparison.OrdinalIgnoreCase) Then
            If _linkCategory.Length > 0 Then
                _linksByCategory(_linkCategory) = _intervalLinks.ToList()
            End If
            _intervalLinks.Clear()
            _linkCategory = _manualCategoryKey
            ' Clears any half-made link, so an interval picked in the old category cannot pair
            ' with one in the new category.
            _firstLinkInterval = Nothing
            If _linksByCategory.ContainsKey(_linkCategory) Then
                _intervalLinks.AddRange(_linksByCategory(_linkCategory))
            End If
            RefreshImplicitLinks(-1)
        End If
    End Sub

    Private Sub RefreshImplicitLinks(selected As Integer)
        _changingLink = True
        _linkList.Items.Clear()
        For index = 0 To _intervalLinks.Count - 1
            Dim link = _intervalLinks(index)
            ' In local-ellipsoid mode each item shows its effective range. Otherwise a thickness
            ' of 0 is shown as automatic.
            _linkList.Items.Add(If(_ellipsoidMode.SelectedIndex = 1,
                T("ImplicitRangedLinkItem", index + 1, link.First.Borehole,
                    link.Second.Borehole, EffectiveLinkRange(link)),
                If(link.Thickness = 0, T("ImplicitAutomaticLinkItem", index + 1,
                    link.First.Borehole, link.Second.Borehole),
                    T("ImplicitLinkItem", index + 1, link.First.Borehole,
                    link.Second.Borehole, link.Thickness))))
        Next
        ' A stale index, for example after a deletion shortens the list, falls back to no
        ' selection.
        _linkList.SelectedIndex = If(selected >= 0 AndAlso selected < _intervalLinks.Count,
            selected, -1)
        _changingLink = False
        UpdateImplicitLinkRangeEditor()
    End Sub

    Private Function EffectiveLinkRange(link As ImplicitIntervalLink) As Double
        ' A per-link range overrides the range from the shared options.
        Return If(link.LocalRange.HasValue, link.LocalRange.Value,
            ReadOptions(False).Range)
    End Function

    Private Sub UpdateImplicitLinkRangeEditor()
        Dim selected = _linkList.SelectedIndex
        ' The flag stops the `Text` assignment below from running `EditImplicitLinkRange`.
        ' Clearing `_invalidLinkRange` drops an error that belonged to the previously selected
        ' link.
        _changingLink = True
        _invalidLinkRange = False
        _linkRange.IsEnabled = _ellipsoidMode.SelectedIndex = 1 AndAlso
            selected >= 0 AndAlso selected < _intervalLinks.Count
        ' Uses the current culture with G12 formatting, which `EditImplicitLinkRange` parses back
        ' with the same culture.
        _linkRange.Text = If(_linkRange.IsEnabled,
            EffectiveLinkRange(_intervalLinks(selected)).ToString("G12",
            CultureInfo.CurrentCulture), "")
        _changingLink = False
    End Sub

    Private Sub EditImplicitLinkRange()
        If _changingLink OrElse _cancellation IsNot Nothing OrElse Not _linkRange.IsEnabled Then Return
        Dim selected = _linkList.SelectedIndex
        If selected < 0 OrElse selected >= _intervalLinks.Count Then Return
        Dim range As Double
        ' Text that does not parse, infinity, NaN and values at or below zero are invalid. For
        ' example, "0" is rejected and "250" is accepted.
        _invalidLinkRange = Not Double.TryParse(_linkRange.Text,
            NumberStyles.Float, CultureInfo.CurrentCulture, range) OrElse
            Not IsFinite(range) OrElse range <= 0
        If Not _invalidLinkRange Then
            Try
                Dim link = _intervalLinks(selected).WithLocalRange(range)
                ' The result is discarded: this only checks that an ellipsoid can be built at the
                ' new range. The check throws before the list is changed, so a rejected range
                ' leaves the stored link as it was.
                ImplicitLocalEllipsoids.FromLink(link, ReadOptions(False), "")
                _linksEdited = True
                _intervalLinks(selected) = link
                _changingLink = True
                ' Only this item's text is replaced, and the guard keeps the re-selection from
                ' reloading the editor over the user's typing.
                _linkList.Items(selected) = T("ImplicitRangedLinkItem", selected + 1,
                    link.First.Borehole, link.Second.Borehole, range)
                _linkList.SelectedIndex = selected
                _changingLink = False
            Catch ex As ArgumentException
                _invalidLinkRange = True
            End Try
        End If
        ' Runs even when the value is invalid; `_invalidLinkRange` then blocks conversion through
        ' `CanConvertImplicitLink`.
        ParametersChanged()
        If _invalidLinkRange Then
            Localize(_status, TextBlock.TextProperty, "LithologyModel",
                "ImplicitInvalidLinkRange")
        End If
    End Sub
End Class
