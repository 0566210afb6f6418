' Builds a dialog that moves, rotates and scales the project's entities of the checked kinds
' around a reference point, shows a preview drawn as box outlines, and keeps named parameter
' templates. Each numeric text box is registered by key in _inputs. ReadParameters turns those
' boxes and the check boxes into an EntityTransformParameters, and Fill writes one back into them.
' Each edit raises UpdatePreview, which reads the parameters, collects the bounding boxes of the
' groups in scope, transforms their corners and draws both sets on a canvas. The _loading flag
' must stay True while controls are built or filled, so that their change events do not redraw
' half-set values. Apply builds a VisibleEntityTransform command, asks for confirmation, runs it
' on the project and stores the parameters as the last used ones.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports MelviLor
Imports MelviLor.IRMForm
Imports RMFreeCore.Configuration
Imports RMFreeCore.Localization
Imports GarmeRen
Imports RMFreeForms

''' <summary>
''' A modal dialog that ends with DialogResult = True only after a transform has been run; Cancel
''' closes it without changing the project.
''' </summary>
Public NotInheritable Class EntityTransformDialog : Inherits ParameterWindow
    Private ReadOnly _project As ProyectoGeom
    ''' <summary>
    ''' Template store. When none is passed in, one is created with Nothing, and it also holds the
    ''' last applied parameters.
    ''' </summary>
    Private ReadOnly _store As EntityTransformTemplates
    ''' <summary>
    ''' Exactly ten boxes are registered here: Old and New for X, Y and Z, the three turn fields,
    ''' and Factor. ReadParameters and Fill both rely on these exact keys.
    ''' </summary>
    Private ReadOnly _inputs As New Dictionary(Of String, TextBox)()
    ''' <summary>
    ''' One check box per TipoEntidad value; the checked ones make up both EntityMask and the scope
    ''' passed to VisibleEntityTransform.
    ''' </summary>
    Private ReadOnly _types As New Dictionary(Of TipoEntidad, CheckBox)()
    Private ReadOnly _scale As New CheckBox()
    Private ReadOnly _sizes As New CheckBox()
    ''' <summary>
    ''' Indexes 0, 1 and 2 map to ScaleX, ScaleY and ScaleZ in ReadParameters and Fill.
    ''' </summary>
    Private ReadOnly _axes As CheckBox() = {New CheckBox With {.Content = "X", .IsChecked = True}, New CheckBox With {.Content = "Y", .IsChecked = True}, New CheckBox With {.Content = "Z", .IsChecked = True}}
    Private ReadOnly _templates As New ComboBox With {.Width = 180, .DisplayMemberPath = "Name"}
    Private ReadOnly _templateName As New TextBox With {.Width = 170, .MaxLength = 80}
    Private ReadOnly _status As New TextBlock With {.TextWrapping = TextWrapping.Wrap}
    Private ReadOnly _summary As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .LineHeight = 21}
    Private ReadOnly _preview As New Canvas With {.MinHeight = 120, .ClipToBounds = True}
    Private ReadOnly _plane As New ComboBox With {.Width = 90, .ItemsSource = New String() {"XY", "XZ", "YZ"}, .SelectedIndex = 0}
    Private ReadOnly _apply As New Button()
    ''' <summary>
    ''' Starts True so that the TextChanged and SelectionChanged events raised while the constructor
    ''' builds and fills controls return early from UpdatePreview.
    ''' </summary>
    Private _loading As Boolean = True

    ''' <summary>
    ''' Looks up localized text in the "EntityTransform" section. The dialog also uses it to
    ''' translate exception messages that are really keys.
    ''' </summary>
    Public Shared Function T(key As String, ParamArray args As Object()) As String
        Return LocalizationService.T("EntityTransform", key, args)
    End Function
    Public Sub New(project As ProyectoGeom, Optional store As EntityTransformTemplates = Nothing)
        _project = project : _store = If(store, New EntityTransformTemplates(Nothing))
        UseRecMinDialogStyle()
        ' NameOf(Title) is the string "Title", so the window caption and the header share one
        ' localization key.
        Title = T(NameOf(Title)) : Width = 1040 : Height = 880 : MinWidth = 880 : MinHeight = 650
        MaxHeight = SystemParameters.WorkArea.Height - 24 : WindowStartupLocation = WindowStartupLocation.CenterOwner : ShowInTaskbar = False
        Dim layout = New DockPanel With {.Margin = New Thickness(24)}
        Dim header = New StackPanel With {.Margin = New Thickness(0, 0, 0, 16)}
        header.Children.Add(New TextBlock With {.Text = T("Title"), .FontSize = 25, .FontWeight = FontWeights.SemiBold})
        header.Children.Add(New TextBlock With {.Text = T("Hint"), .TextWrapping = TextWrapping.Wrap, .Opacity = 0.75, .Margin = New Thickness(0, 8, 0, 0)})
        DockPanel.SetDock(header, Dock.Top) : layout.Children.Add(header)
        Dim templateBar = New DockPanel()
        templateBar.Children.Add(New TextBlock With {.Text = T("Templates"), .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(0, 0, 12, 0)})
        Dim buttons = New WrapPanel With {.HorizontalAlignment = HorizontalAlignment.Right}
        For Each text As String In {"Load", "Save", "Delete", "Reset"}
            ' Each button's handler captures its own action name, which TemplateAction then
            ' dispatches on.
            Dim value = text
            Dim button = New Button With {.Content = T(value), .Margin = New Thickness(6, 0, 0, 0)}
            AddHandler button.Click, Sub() TemplateAction(value)
            buttons.Children.Add(button)
        Next
        DockPanel.SetDock(buttons, Dock.Right) : templateBar.Children.Add(buttons)
        Dim names = New StackPanel With {.Orientation = Orientation.Horizontal}
        names.Children.Add(_templates)
        names.Children.Add(New TextBlock With {.Text = T("TemplateName"), .VerticalAlignment = VerticalAlignment.Center, .Margin = New Thickness(10, 0, 6, 0)})
        names.Children.Add(_templateName) : templateBar.Children.Add(names)
        ' Picking a template copies its name into the name box, so Save then overwrites it unless
        ' the name is edited.
        AddHandler _templates.SelectionChanged, Sub() If TypeOf _templates.SelectedItem Is EntityTransformTemplate Then _templateName.Text = DirectCast(_templates.SelectedItem, EntityTransformTemplate).Name
        Dim templateCard = DialogCard(templateBar, 12) : templateCard.Margin = New Thickness(0, 0, 0, 16) : DockPanel.SetDock(templateCard, Dock.Top) : layout.Children.Add(templateCard)
        Dim footer = New DockPanel With {.Margin = New Thickness(0, 16, 0, 0)}
        Dim actions = New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        Dim cancel = New Button With {.Content = T("Cancel"), .IsCancel = True, .MinWidth = 100}
        _apply.Content = T("Apply") : _apply.MinWidth = 130 : _apply.Margin = New Thickness(8, 0, 0, 0) : _apply.SetResourceReference(FrameworkElement.StyleProperty, "DialogPrimaryButtonStyle")
        ' _status is added last, so it fills the footer space left of the buttons.
        actions.Children.Add(cancel) : actions.Children.Add(_apply) : DockPanel.SetDock(actions, Dock.Right) : footer.Children.Add(actions) : footer.Children.Add(_status) : DockPanel.SetDock(footer, Dock.Bottom) : layout.Children.Add(footer)
        Dim body = New Grid()
        body.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(440)})
        body.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(16)})
        body.ColumnDefinitions.Add(New ColumnDefinition())
        Dim controls = New StackPanel() : Dim referenceCard = New StackPanel() : referenceCard.Children.Add(Heading("Reference"))
        Dim reference = New Grid() : reference.ColumnDefinitions.Add(New ColumnDefinition()) : reference.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(115)}) : reference.ColumnDefinitions.Add(New ColumnDefinition With {.Width = New GridLength(115)})
        For row = 0 To 3 : reference.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto}) : Next
        Place(reference, New TextBlock With {.Text = T("Old")}, 0, 1) : Place(reference, New TextBlock With {.Text = T("New")}, 0, 2)
        Dim axes = {"X", "Y", "Z"}
        For index = 0 To axes.Length - 1
            Dim axis = axes(index)
            Place(reference, New TextBlock With {.Text = T("Coordinate" & axis), .VerticalAlignment = VerticalAlignment.Center}, index + 1, 0)
            ' Creates and registers the six reference boxes; Input hooks each to UpdatePreview.
            Place(reference, Input("Old" & axis), index + 1, 1) : Place(reference, Input("New" & axis), index + 1, 2)
        Next
        referenceCard.Children.Add(reference)
        Dim center = New Button With {.Content = T("Center"), .Margin = New Thickness(0, 6, 0, 0), .HorizontalAlignment = HorizontalAlignment.Left, .MinHeight = 38, .Padding = New Thickness(12, 6, 12, 6), .FontSize = 11}
        AddHandler center.Click, Sub() CenterReference()
        referenceCard.Children.Add(center) : controls.Children.Add(Card(referenceCard))
        Dim rotationCard = New StackPanel() : rotationCard.Children.Add(Heading("Rotation"))
        For Each fieldName In {"TurnZ", "TurnNorth", "TurnEast"} : rotationCard.Children.Add(Field(fieldName)) : Next
        rotationCard.Children.Add(New TextBlock With {.Text = T("Order"), .TextWrapping = TextWrapping.Wrap, .Opacity = 0.7, .FontSize = 11, .Margin = New Thickness(0, 8, 0, 0)})
        controls.Children.Add(Card(rotationCard))
        Dim scaleCard = New StackPanel() : scaleCard.Children.Add(Heading("Scaling")) : _scale.Content = T("EnableScale") : scaleCard.Children.Add(_scale) : scaleCard.Children.Add(Field("Factor"))
        Dim axisChecks = New WrapPanel()
        For Each axis In _axes
            axis.Margin = New Thickness(0, 6, 24, 8) : axisChecks.Children.Add(axis)
            AddHandler axis.Click, Sub() UpdatePreview()
        Next
        scaleCard.Children.Add(axisChecks) : _sizes.Content = T("ScaleSizes") : scaleCard.Children.Add(_sizes) : controls.Children.Add(Card(scaleCard))
        Dim scopeCard = New StackPanel() : scopeCard.Children.Add(Heading("Scope"))
        Dim typesPanel = New WrapPanel()
        ' The labels array is indexed by the enum's integer value, so every TipoEntidad value must
        ' lie in 0 to 8 for the lookup to succeed.
        Dim labels = {"Lines", "Surfaces", "Points", "Triangles", "Blocks", "Drillholes", "Rasters", "Notes", "Layers"}
        For Each kind As TipoEntidad In [Enum].GetValues(GetType(TipoEntidad))
            Dim chip = New CheckBox With {.Content = T(labels(CInt(kind))), .IsChecked = True, .Margin = New Thickness(0, 4, 16, 4)}
            _types.Add(kind, chip) : typesPanel.Children.Add(chip)
            AddHandler chip.Click, Sub() UpdatePreview()
        Next
        scopeCard.Children.Add(typesPanel) : body.Children.Add(New ScrollViewer With {.Content = controls, .VerticalScrollBarVisibility = ScrollBarVisibility.Auto})
        Dim preview = New DockPanel()
        Dim previewHead = New DockPanel() : DockPanel.SetDock(_plane, Dock.Right) : previewHead.Children.Add(_plane) : previewHead.Children.Add(Heading("Preview")) : DockPanel.SetDock(previewHead, Dock.Top) : preview.Children.Add(previewHead)
        Dim description = New StackPanel With {.Margin = New Thickness(0, 12, 0, 0)}
        description.Children.Add(New TextBlock With {.Text = T("Legend"), .TextWrapping = TextWrapping.Wrap, .FontSize = 12, .Opacity = 0.75})
        description.Children.Add(_summary) : scopeCard.Margin = New Thickness(0, 18, 0, 0) : description.Children.Add(scopeCard)
        description.Children.Add(New TextBlock With {.Text = T("DrawingOnly"), .TextWrapping = TextWrapping.Wrap, .Margin = New Thickness(0, 16, 0, 0), .Opacity = 0.75})
        ' _preview is added after the docked parts, so the canvas takes whatever space remains;
        ' its size feeds the scale in UpdatePreview.
        DockPanel.SetDock(description, Dock.Bottom) : preview.Children.Add(description) : preview.Children.Add(_preview)
        Dim previewCard = DialogCard(preview, 18) : Grid.SetColumn(previewCard, 2) : body.Children.Add(previewCard) : layout.Children.Add(body) : Content = layout
        AddHandler _preview.SizeChanged, Sub() UpdatePreview()
        AddHandler _plane.SelectionChanged, Sub() UpdatePreview()
        AddHandler _scale.Click, Sub() UpdatePreview()
        AddHandler _sizes.Click, Sub() UpdatePreview()
        AddHandler _apply.Click, Sub() ApplyTransform()
        ' Starts from the last applied parameters. If reading the store fails, defaults are shown
        ' with the error, and the template list is never filled because RefreshTemplates is
        ' skipped.
        Try : Fill(_store.Read().Last) : RefreshTemplates() : Catch ex As Exception : Fill(New EntityTransformParameters) : _status.Text = Message(ex) : End Try
        ' Clears the flag only after all controls hold values. The first drawing waits for Loaded,
        ' when the canvas has an actual size.
        _loading = False : AddHandler Loaded, Sub() UpdatePreview()
    End Sub
    Private Shared Function Heading(key As String) As TextBlock
        Heading = New TextBlock With {.Text = T(key), .FontWeight = FontWeights.SemiBold, .FontSize = 16, .Margin = New Thickness(0, 0, 0, 10)}
    End Function
    Private Function Card(child As UIElement) As Border
        Card = DialogCard(child, 12) : Card.Margin = New Thickness(0, 0, 0, 12)
    End Function
    Private Shared Sub Place(grid As Grid, element As UIElement, row As Integer, col As Integer)
        Grid.SetRow(element, row) : Grid.SetColumn(element, col) : grid.Children.Add(element)
    End Sub
    ''' <summary>
    ''' Every box starts at "0" and is both registered under its key and hooked to redraw the
    ''' preview.
    ''' </summary>
    Private Function Input(key As String) As TextBox
        Dim box = New TextBox With {.Text = "0", .MinHeight = 28, .Height = 30, .Padding = New Thickness(6, 2, 6, 2), .Margin = New Thickness(2), .HorizontalContentAlignment = HorizontalAlignment.Right}
        _inputs.Add(key, box)
        AddHandler box.TextChanged, Sub() UpdatePreview()
        Input = box
    End Function
    Private Function Field(key As String) As UIElement
        Dim panel = New DockPanel() : Dim text = Input(key) : text.Width = 115 : DockPanel.SetDock(text, Dock.Right) : panel.Children.Add(text) : panel.Children.Add(New TextBlock With {.Text = T(key), .VerticalAlignment = VerticalAlignment.Center}) : Return panel
    End Function
    ''' <summary>
    ''' Parses each registered box with the current culture. A box that fails the parse or the
    ''' finiteness check throws ArgumentException("InvalidParameters"), which Message shows
    ''' localized. Check boxes become flags, and Validate runs last, so callers only get parameters
    ''' that passed it.
    ''' </summary>
    Public Function ReadParameters() As EntityTransformParameters
        Dim values As New Dictionary(Of String, Double)()
        For Each pair In _inputs
            Dim value As Double : If Not Double.TryParse(pair.Value.Text, NumberStyles.Float, CultureInfo.CurrentCulture, value) OrElse Not IsFinite(value) Then Throw New ArgumentException("InvalidParameters")
            values(pair.Key) = value
        Next
        Dim result = New EntityTransformParameters With {.OldX = values("OldX"), .OldY = values("OldY"), .OldZ = values("OldZ"), .NewX = values("NewX"), .NewY = values("NewY"), .NewZ = values("NewZ"), .TurnZ = values("TurnZ"), .TurnNorth = values("TurnNorth"), .TurnEast = values("TurnEast"), .Factor = values("Factor"),
            .Scale = CBool(_scale.IsChecked),
            .ScaleSizes = CBool(_sizes.IsChecked),
            .ScaleX = CBool(_axes(0).IsChecked),
            .ScaleY = CBool(_axes(1).IsChecked),
            .ScaleZ = CBool(_axes(2).IsChecked),
            .EntityMask = _types.Where(Function(pair) CBool(pair.Value.IsChecked)).Sum(Function(pair) (1 << CInt(pair.Key)))}
        ' Each checked kind sets bit (1 << value) of EntityMask. For example, kinds with values 0
        ' and 2 give 1 + 4 = 5. Sum acts as a bitwise Or only because the dictionary keys are
        ' distinct. Fill decodes the mask with the same shifts.
        result.Validate() : Return result
    End Function
    ''' <summary>
    ''' Saves and restores _loading rather than setting it False, so a call from the constructor
    ''' keeps the flag True. The preview is then redrawn once instead of once for each box.
    ''' </summary>
    Private Sub Fill(p As EntityTransformParameters)
        Dim previous = _loading : _loading = True
        Dim values = {p.OldX, p.OldY, p.OldZ, p.NewX, p.NewY, p.NewZ, p.TurnZ, p.TurnNorth, p.TurnEast, p.Factor}
        Dim names = {"OldX", "OldY", "OldZ", "NewX", "NewY", "NewZ", "TurnZ", "TurnNorth", "TurnEast", "Factor"}
        ' Formats with "R" and the current culture, so ReadParameters reads the same value back.
        For index = 0 To names.Length - 1 : _inputs(names(index)).Text = values(index).ToString("R", CultureInfo.CurrentCulture) : Next
        _scale.IsChecked = p.Scale : _sizes.IsChecked = p.ScaleSizes : _axes(0).IsChecked = p.ScaleX : _axes(1).IsChecked = p.ScaleY : _axes(2).IsChecked = p.ScaleZ
        ' Reverses the encoding in ReadParameters: a kind is checked when its bit is set. For
        ' example, a mask of 5 checks the kinds with values 0 and 2.
        For Each kind In _types.Keys : _types(kind).IsChecked = (p.EntityMask And (1 << CInt(kind))) <> 0 : Next
        _loading = previous : UpdatePreview()
    End Sub
    Private Function Chosen() As TipoEntidad()
        Return _types.Where(Function(pair) CBool(pair.Value.IsChecked)).[Select](Function(pair) pair.Key).ToArray()
    End Function
    ''' <summary>
    ''' Returns the eight corners of each bounding box for the groups in scope. Groups whose box
    ''' result has a false third item are left out of both the preview and the centering.
    ''' </summary>
    Private Function Boxes() As List(Of Point3D())
        Dim result = New List(Of Point3D())()
        For Each entity In VisibleEntityTransform.Scope(_project, Chosen())
            Dim box = _project.GetGroupBoundingBox(entity.Tipo, entity.GroupIndex)
            If Not box.Item3 Then Continue For
            Dim points = New List(Of Point3D)()
            ' With x varying fastest, then y, then z, corner index = x + 2y + 4z, where each digit
            ' is 0 for the min and 1 for the max side. So 0 is all minimums, 3 is max X and max Y
            ' at min Z, and 7 is all maximums. The edge list in UpdatePreview depends on this
            ' order.
            For Each z In {box.Item1.Z, box.Item2.Z} : For Each y In {box.Item1.Y, box.Item2.Y} : For Each x In {box.Item1.X, box.Item2.X} : points.Add(New Point3D(x, y, z)) : Next : Next : Next
            result.Add(points.ToArray())
        Next
        Boxes = result
    End Function
    ''' <summary>
    ''' Sets both Old and New to the rounded midpoint of the combined extent, so the New minus Old
    ''' shift in the summary becomes zero. Does nothing when no box is in scope.
    ''' </summary>
    Private Sub CenterReference()
        Dim groups = Boxes()
        Dim points = groups.SelectMany(Function(box) box).ToArray()
        If points.Length = 0 Then Return
        Dim result = New EntityTransformParameters() With {.OldX = ((points.Min(Function(v) v.X) + points.Max(Function(v) v.X)) / 2), .OldY = ((points.Min(Function(v) v.Y) + points.Max(Function(v) v.Y)) / 2), .OldZ = ((points.Min(Function(v) v.Z) + points.Max(Function(v) v.Z)) / 2)}
        ' Rounds away from zero to whole units: an X range from 10 to 15 gives 12.5 and shows 13,
        ' and -12.5 shows -13. The value is written as text, so each box's TextChanged redraws the
        ' preview.
        For Each axis In {"X", "Y", "Z"} : Dim value = Math.Round(If(axis = "X", result.OldX, If(axis = "Y", result.OldY, result.OldZ)), MidpointRounding.AwayFromZero) : _inputs("Old" & axis).Text = value.ToString("0", CultureInfo.CurrentCulture) : _inputs("New" & axis).Text = _inputs("Old" & axis).Text : Next
    End Sub
    ''' <summary>
    ''' Any parse, validation or drawing error disables Apply, shows the message and clears the
    ''' canvas. The preview can never offer Apply for unreadable input.
    ''' </summary>
    Private Sub UpdatePreview()
        If _loading Then Return
        Try
            Dim parameters = ReadParameters() : Dim original = Boxes() : Dim moved = original.[Select](Function(box) box.Select(Function(v) parameters.Apply(v)).ToArray()).ToList()
            ' Apply is enabled only for a non-identity transform with at least one box in scope.
            ' The summary reports the box count and the New minus Old shift on each axis.
            _status.Text = If(parameters.IsIdentity, T("NoChange"), "") : _apply.IsEnabled = Not parameters.IsIdentity AndAlso original.Count > 0 : _summary.Text = T("Summary", original.Count, parameters.NewX - parameters.OldX, parameters.NewY - parameters.OldY, parameters.NewZ - parameters.OldZ)
            _preview.Children.Clear()
            ' Originals and moved corners are measured together, so both outlines fit inside the
            ' same frame.
            Dim all = original.Concat(moved).SelectMany(Function(v) v).ToArray() : If all.Length = 0 Then Return
            Dim plane = _plane.SelectedIndex
            ' Plane index 0 (XY) maps to (X, Y), 1 (XZ) to (X, Z), and 2 (YZ) to (Y, Z).
            Dim u As Func(Of Point3D, Double) = Function(v) If(plane = 2, v.Y, v.X)
            Dim w As Func(Of Point3D, Double) = Function(v) If(plane = 0, v.Y, v.Z)
            Dim minU = all.Min(u), minW = all.Min(w), maxU = all.Max(u), maxW = all.Max(w)
            ' Leaves a 16-pixel margin on each side and uses one scale for both axes to keep
            ' proportions. For a 432 by 232 canvas and an extent of 100 by 20, the scale is
            ' Min(400/100, 200/20) = 4. The 0.001 floor avoids division by zero for flat extents.
            Dim width = Math.Max(10.0, _preview.ActualWidth - 32), height = Math.Max(10.0, _preview.ActualHeight - 32), scale = Math.Min(width / Math.Max(0.001, maxU - minU), height / Math.Max(0.001, maxW - minW))
            Dim draw As Action(Of List(Of Point3D()), Brush) = Sub(items, color)
                                                                   ' Only the first 250 boxes of each set are drawn,
                                                                   ' which caps the number of Line shapes at 3000 per
                                                                   ' colour.
                                                                   For Each points In items.Take(250)
                                                                       ' Four edges trace the low-z face, four the high-z
                                                                       ' face, and four join matching corners, using the
                                                                       ' corner order built in Boxes.
                                                                       For Each edge As (Integer, Integer) In {(0, 1), (1, 3), (3, 2), (2, 0), (4, 5), (5, 7), (7, 6), (6, 4), (0, 4), (1, 5), (2, 6), (3, 7)}
                                                                           ' The vertical coordinate is flipped, so larger w
                                                                           ' values appear higher on the canvas.
                                                                           Dim p1 = points(edge.Item1), p2 = points(edge.Item2) : Dim line = New Shapes.Line With {.X1 = 16 + (u(p1) - minU) * scale, .Y1 = 16 + height - (w(p1) - minW) * scale, .X2 = 16 + (u(p2) - minU) * scale, .Y2 = 16 + height - (w(p2) - minW) * scale, .Stroke = color, .StrokeThickness = 1.5}
                                                                           _preview.Children.Add(line)
                                                                       Next
                                                                   Next
                                                               End Sub
            draw(original, Brushes.SlateGray) : draw(moved, Brushes.DarkOrange)
        Catch ex As Exception : _apply.IsEnabled = False : _status.Text = Message(ex) : _preview.Children.Clear()
        End Try
    End Sub
    Private Sub RefreshTemplates()
        ' Reselects the template whose name matches the name box, ignoring case; with no match the
        ' selection is cleared.
        Dim templates = _store.Read().Templates : _templates.ItemsSource = templates : _templates.SelectedItem = templates.FirstOrDefault(Function(t) t.Name.Equals(_templateName.Text, StringComparison.OrdinalIgnoreCase))
    End Sub
    ''' <summary>
    ''' Reset restores default parameters without touching the store. Save uses the typed name,
    ''' while Load and Delete use the selected template's name and fall back to the typed one. Name
    ''' matching ignores case throughout, and errors only reach the status line.
    ''' </summary>
    Private Sub TemplateAction(action As String)
        Try
            If action = "Reset" Then Fill(New EntityTransformParameters) : Return
            Dim selected = TryCast(_templates.SelectedItem, EntityTransformTemplate) : Dim name = If(action = "Save", _templateName.Text.Trim(), If(selected?.Name, _templateName.Text.Trim()))
            Dim existing = _store.Read().Templates.FirstOrDefault(Function(t) t.Name.Equals(name, StringComparison.OrdinalIgnoreCase))
            Select Case action
                Case "Load"
                    If existing Is Nothing Then Throw New ArgumentException("ChooseTemplate")
                    Fill(existing.Parameters)
                Case "Save"
                    Dim parameters = ReadParameters()
                    ' An existing name needs explicit confirmation, with No as the default;
                    ' declining leaves the store unchanged.
                    If existing IsNot Nothing AndAlso MessageBox.Show(Me, T("Overwrite", name), Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes Then Return
                    ' The third argument tells the store whether this save replaces an existing
                    ' template.
                    _store.Save(name, parameters, existing IsNot Nothing) : RefreshTemplates() : _status.Text = T("Saved", name)
                Case "Delete"
                    If existing Is Nothing Then Throw New ArgumentException("ChooseTemplate")
                    If MessageBox.Show(Me, T("DeleteTemplate", name), Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes Then Return
                    ' Clears the name box before refreshing, so no template stays selected after a
                    ' delete.
                    _store.Delete(name) : _templateName.Clear() : RefreshTemplates()
            End Select
        Catch ex As Exception : _status.Text = Message(ex) : End Try
    End Sub
    ''' <summary>
    ''' Treats the exception message as a localization key when T returns something different for
    ''' it; otherwise the raw message is shown.
    ''' </summary>
    Private Shared Function Message(ex As Exception) As String
        Message = If(T(ex.Message) <> ex.Message, T(ex.Message), ex.Message)
    End Function
    ''' <summary>
    ''' Reads the parameters again rather than trusting the preview, builds the command for the
    ''' checked kinds and asks for confirmation with its group and item counts. Only then is the
    ''' editor deactivated and the command executed.
    ''' </summary>
    Private Sub ApplyTransform()
        Try
            Dim parameters = ReadParameters() : Dim command = New VisibleEntityTransform(_project, parameters, Chosen(), T(NameOf(Title)))
            ' An empty command is reported as no change and never reaches confirmation.
            If command.ItemCount = 0 Then _status.Text = T("NoChange") : Return
            If MessageBox.Show(Me, T("Confirm", command.GroupCount, command.ItemCount), Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) <> MessageBoxResult.Yes Then Return
            _project.ElementEditor.Deactivate() : _project.EjecutarComando(command)
            ' A failure to store the last parameters is only reported; the transform has already
            ' run, and the dialog still closes with success.
            Try : _store.SaveLast(parameters) : Catch ex As Exception : MessageBox.Show(Me, T("SaveLastError", ex.Message), Title) : End Try
            DialogResult = True
        Catch ex As Exception : _status.Text = Message(ex) : End Try
    End Sub
End Class
