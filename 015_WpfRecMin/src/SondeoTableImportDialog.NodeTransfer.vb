' Builds the part of the import dialog that previews parsed borehole data and repurposes the
' dialog to move one project node's boreholes into a database. ForNode captures a snapshot of the
' node, constructs the dialog and calls ConfigureNodeTransfer. ConfigureNodeTransfer reshapes the
' window to show only the database panel, then calls RestoreNodeTransferPreview now and again on
' Loaded. RestoreNodeTransferPreview copies the snapshot's result and files into the shared
' _result, _files and _settings fields. ShowPreview and ReviewRequest then read those same fields.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports GalvaRo.Boreholes
Imports RMFreeCore
Imports RMFreeCore.Data.Factory
Imports RMFreeCore.Models
Imports GarmeRen

Partial Public Class SondeoTableImportDialog
    Inherits ParameterWindow

    ''' <summary>
    ''' Rebuilds every preview tab from _result, so _result must be set first. Each data table is
    ''' capped at 250 rows; with three holes of 200 samples each, the assay tab shows all of the
    ''' first hole and 50 rows of the second.
    ''' </summary>
    Private Sub ShowPreview()
        _previewTabs.Items.Clear()
        Dim result = _result

        ' The catalog and help lines switch to the DT texts when _databaseOnly is set; the other
        ' lines are the same in both modes.
        _summary.Text = T("Summary", result.Holes.Count, result.Holes.Sum(Function(h) h.Assays.Count), result.Holes.Sum(Function(h) h.Lithologias.Count), result.Holes.Sum(Function(h) h.Zonas.Count)) & Environment.NewLine _
            & If(_databaseOnly, DT("UpsertCatalogSummary", result.Group.AssayFields.Count, result.Group.LithologyCatalog.Count, result.Group.ZoneCatalog.Count), T("CatalogSummary", result.Group.AssayFields.Count, result.Group.LithologyCatalog.Count, result.Group.ZoneCatalog.Count)) & Environment.NewLine _
            & T("ProblemSummary", result.ErrorCount, result.WarningCount, result.ExcludedHoles) & Environment.NewLine _
            & If(_databaseOnly, DT("UpsertPreviewHelp"), T("PreviewHelp")) & Environment.NewLine _
            & T("ElementEditingHelp") & Environment.NewLine _
            & T("OverlapActionHelp")
        PreviewTable("Holes", result.Holes.Take(250).Select(Function(h) New With {.Hole = h.Id, .Name = h.Nombre, .X = h.X0, .Y = h.Y0, .Z = h.Z0, .Length = h.LongitudTotal, .Stations = h.Desviaciones.Count, .Samples = h.Assays.Count, .Geologies = h.Lithologias.Count, .Zones = h.Zonas.Count}).ToArray(), "Hole", "Name", "X", "Y", "Z", "Length", "Stations", "Samples", "Geologies", "Zones")
        PreviewTable("Stations", result.Holes _
            .SelectMany(Function(h) h.Desviaciones.Select(Function(d) New With {.Hole = h.Nombre, .Depth = d.Distancia, .Azimuth = d.Azimut, .Dip = d.Inclinacion})) _
            .Take(250).ToArray(), "Hole", "Depth", "Azimuth", "Dip")
        Dim assays = TableGrid()
        assays.IsReadOnly = True
        Column(assays, "Hole", "Hole", False, 110)
        Column(assays, "From", "From", False, 110)
        Column(assays, "To", "To", False, 110)
        ' Adds one column per assay field, bound by position into the row's Values. With three
        ' fields, the bindings are Values[0], Values[1] and Values[2], so column order follows
        ' AssayFields.
        For i = 0 To result.Group.AssayFields.Count - 1
            assays.Columns.Add(New DataGridTextColumn With {.Header = result.Group.AssayFields(i).Name, .MinWidth = 110, .Binding = New Binding($"Values[{i}]")})
        Next
        assays.ItemsSource = result.Holes _
            .SelectMany(Function(h) h.Assays.Select(Function(r) New AssayPreviewRow(h.Nombre, r))) _
            .Take(250).ToArray()
        _previewTabs.Items.Add(New TabItem With {.Header = T("Assays"), .Content = assays})
        PreviewTable("Lithology", result.Holes _
            .SelectMany(Function(h) h.Lithologias.Select(Function(r) New With {.Hole = h.Nombre, .From = r.Desde, .[To] = r.Hasta, .Name = r.Valor, .Id = r.IdItem})) _
            .Take(250).ToArray(), "Hole", "From", "To", "Name", "Id")
        PreviewTable("Zones", result.Holes _
            .SelectMany(Function(h) h.Zonas.Select(Function(r) New With {.Hole = h.Nombre, .From = r.Desde, .[To] = r.Hasta, .Name = r.Valor, .Id = r.IdItem})) _
            .Take(250).ToArray(), "Hole", "From", "To", "Name", "Id")
        _elementEditor = TableGrid()
        Column(_elementEditor, "Original", "Original", False, 160)
        Column(_elementEditor, "ElementName", "Name", True, 130)
        TypeColumn(_elementEditor)
        UnitColumn(_elementEditor)
        Column(_elementEditor, "Description", "Description", True, 150)
        ' Lists only included Element-role columns from assay files. Edits in this grid change
        ' those column objects directly, and the two handlers below react to those edits.
        _elementEditor.ItemsSource = _files.Where(Function(f) f.Kind = SondeoImportKind.Assays).SelectMany(Function(f) f.Columns).Where(Function(c) c.Include AndAlso c.Role = SondeoImportRole.Element).ToList()
        AddHandler _elementEditor.BeginningEdit, AddressOf OpenElementEditor
        AddHandler _elementEditor.CellEditEnding, AddressOf RefreshElementEditor
        _previewTabs.Items.Add(New TabItem With {.Header = T("Elements"), .Content = _elementEditor})
        PreviewTable("Catalogs", result.Group.LithologyCatalog.Select(Function(l) New With {.Kind = T("Lithology"), .Id = l.Id, .Name = l.Name}).Concat(result.Group.ZoneCatalog.Select(Function(z) New With {.Kind = T("Zones"), .Id = z.Id, .Name = z.Name})).ToArray(), "Kind", "Id", "Name")
        ShowIssueTable(result)
        _previewTabs.SelectedIndex = 0
    End Sub

    Public Shared Function ForNode(project As MelviLor.ProyectoGeom, index As Integer, refresh As Action) As SondeoTableImportDialog
        ' The snapshot is taken before the dialog exists, so the dialog works from this captured
        ' copy of the node.
        Dim snapshot = MelviLor.SondeoNodeDatabaseTransfer.Capture(project, index)
        Dim dialog As New SondeoTableImportDialog(project, refresh)
        dialog.ConfigureNodeTransfer(snapshot)
        Return dialog
    End Function

    Private Sub ConfigureNodeTransfer(snapshot As MelviLor.SondeoNodeDatabaseTransfer.Snapshot)
        _nodeTransfer = snapshot
        Title = NT("Menu")
        _databaseDestination.IsChecked = True
        _databasePanel.IsEnabled = True
        ' Only help blocks whose current text exactly equals the localized DT("ImportHelp") string
        ' are replaced with the node-transfer help.
        For Each help In _databasePanel.Children.OfType(Of TextBlock)().Where(Function(item) item.Text = DT("ImportHelp"))
            help.Text = NT("Help")
        Next
        _previous.Visibility = Visibility.Collapsed
        _next.Visibility = Visibility.Collapsed
        CType(_tabs.Items(0), TabItem).Header = NT("Menu")
        ' Requires the database panel's parent to be a Panel. Every sibling is hidden, so the
        ' database panel and the summary added below are the only visible children.
        Dim host = CType(_databasePanel.Parent, Panel)
        For Each child As UIElement In host.Children
            If child IsNot _databasePanel Then child.Visibility = Visibility.Collapsed
        Next
        _nodeSummary = New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(4, 12, 4, 12)}
        host.Children.Add(_nodeSummary)
        ShowNodeTransferWorkspace()
        ' Tab 0 stays visible while every later tab is hidden.
        For i = 1 To _tabs.Items.Count - 1
            CType(_tabs.Items(i), TabItem).Visibility = Visibility.Collapsed
        Next
        RestoreNodeTransferPreview()
        ' The restore runs once immediately and again when the window raises Loaded, which repeats
        ' the destination read and the button update at that point.
        AddHandler Loaded, AddressOf RestoreNodeTransferPreview
    End Sub

    Public Shared Function NT(key As String, ParamArray args() As Object) As String
        Return RMFreeCore.Localization.LocalizationService.T("SondeoNodeDatabase", key, args)
    End Function

    Private Sub RestoreNodeTransferPreview()
        ' Once the node has been saved, _result is cleared. The summary below still reports the
        ' snapshot's counts.
        _result = If(_nodeSaved, Nothing, _nodeTransfer.Result)
        _files = _nodeTransfer.Files
        _settings = New SondeoImportSettings With {.Name = _nodeTransfer.Original.Name}
        _previewDatabaseSource = Nothing
        ' The destination is read only while it is not being loaded. Any exception from the read
        ' is swallowed, which leaves _previewDatabaseSource as Nothing.
        If Not _loadingDestination Then
            Try
                _previewDatabaseSource = ReadDatabaseDestination()
            Catch
            End Try
        End If
        _nodeSummary.Text = NT("Summary", _nodeTransfer.Original.Name, _nodeTransfer.Result.Holes.Count, _nodeTransfer.Result.Holes.Sum(Function(h) h.Assays.Count), _nodeTransfer.Result.Holes.Sum(Function(h) h.Lithologias.Count), _nodeTransfer.Result.Holes.Sum(Function(h) h.Zonas.Count))
        UpdateButtons()
    End Sub

    Private Shared Function RT(key As String, ParamArray args As Object()) As String
        Return RMFreeCore.Localization.LocalizationService.T("SondeoImportReview", key, args)
    End Function

    Private Function ReviewRequest() As SondeoDatabaseImportRequest
        ' Review files take precedence over _files for both the file list and the collar check.
        ' The database-only collar flag checks _files alone and is False whenever _databaseOnly is
        ' off.
        Return MelviLor.SondeoDatabaseImportBridge.Request(_result, If(_reviewFiles, _files), CBool(_databaseReplace.IsChecked), If(_reviewFiles, _files).Any(Function(f) f.Kind = SondeoImportKind.Collar), _databaseOnly AndAlso _files.Any(Function(f) f.Kind = SondeoImportKind.Collar), _databaseOnly)
    End Function
End Class
