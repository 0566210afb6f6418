' Modal WPF dialog that asks for a Minetrack work and a UTM zone and hemisphere, with the whole
' layout built in code. The constructor preselects the work whose Id matches selected, or else the
' first one. It also preselects zone and hemisphere when the given EPSG code decodes as a WGS84
' UTM code through MinetrackMapProjection.TryGetUtm. Callers read SelectedWork and Epsg after
' DialogResult is True, which OK sets only after checking the selections and test-building a
' projection for the chosen code.
Imports System.Windows
Imports System.Windows.Controls
Imports RMFreeCore.Integrations.Minetrack
''' <summary>Collects the mandatory Minetrack work and metric UTM coordinate system.</summary>
Public NotInheritable Class MinetrackMapDialog
    Inherits ParameterWindow
    ''' <summary>
    ''' _zone holds boxed Integers 1 to 60, and _hemisphere holds two localized items where index 0
    ''' is north and 1 is south; Epsg relies on both conventions.
    ''' </summary>
    Private ReadOnly _work, _zone, _hemisphere As ComboBox
    Private ReadOnly _error As New TextBlock With {.TextWrapping = TextWrapping.Wrap, .Foreground = Media.Brushes.IndianRed}
    Public ReadOnly Property SelectedWork As MinetrackWork
        Get
            Return TryCast(_work.SelectedItem, MinetrackWork)
        End Get
    End Property
    ''' <summary>
    ''' Valid only once a zone is selected: with no selection, CInt of Nothing gives 0 and UtmEpsg
    ''' throws. For example, zone 30 with south selected yields 32730.
    ''' </summary>
    Public ReadOnly Property Epsg As Integer
        Get
            Return MinetrackMapProjection.UtmEpsg(CInt(_zone.SelectedItem), _hemisphere.SelectedIndex = 1)
        End Get
    End Property
    Public Sub New(works As IReadOnlyList(Of MinetrackWork), selected As Integer, epsg As Integer)
        _work = New ComboBox With {.DisplayMemberPath = NameOf(MinetrackWork.Name),
            .Margin = New Thickness(0, 4, 0, 12)}
        _zone = New ComboBox With {.Name = "UtmZone", .Margin = New Thickness(0, 4, 0, 12)}
        _hemisphere = New ComboBox With {.Name = "UtmHemisphere", .Margin = New Thickness(0, 4, 0, 8)}
        Localize(Me, Window.TitleProperty, "Minetrack", "Title")
        Width = 500
        SizeToContent = SizeToContent.Height
        ResizeMode = ResizeMode.NoResize
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")
        Dim layout As New StackPanel With {.Margin = New Thickness(18)}
        layout.Children.Add(Localized(New TextBlock, TextBlock.TextProperty, "Minetrack", "Work"))
        _work.ItemsSource = works
        ' Falls back to the first work when no Id matches; an empty list leaves nothing selected,
        ' which OK then rejects.
        _work.SelectedItem = If(works.FirstOrDefault(Function(w) w.Id = selected), works.FirstOrDefault())
        layout.Children.Add(_work)
        layout.Children.Add(Localized(New TextBlock, TextBlock.TextProperty, "Minetrack", "UtmZone"))
        ' The zone list matches the 1 to 60 range that UtmEpsg accepts.
        _zone.ItemsSource = Enumerable.Range(1, 60).ToArray()
        layout.Children.Add(_zone)
        layout.Children.Add(Localized(New TextBlock, TextBlock.TextProperty, "Minetrack", "Hemisphere"))
        _hemisphere.Items.Add(LocalizedChoice("Minetrack", "North"))
        _hemisphere.Items.Add(LocalizedChoice("Minetrack", "South"))
        layout.Children.Add(_hemisphere)
        Localize(_zone, Automation.AutomationProperties.NameProperty, "Minetrack", "UtmZone")
        Localize(_hemisphere, Automation.AutomationProperties.NameProperty, "Minetrack", "Hemisphere")
        Dim zone As Integer, south As Boolean
        ' For a code that is not UTM, such as 4326, both boxes stay unselected and the user must
        ' choose.
        If MinetrackMapProjection.TryGetUtm(epsg, zone, south) Then
            _zone.SelectedItem = zone : _hemisphere.SelectedIndex = If(south, 1, 0)
        End If
        layout.Children.Add(Localized(New TextBlock With {.TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 12)}, TextBlock.TextProperty, "Minetrack", "MapHint"))
        layout.Children.Add(_error)
        Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal,
            .HorizontalAlignment = HorizontalAlignment.Right, .Margin = New Thickness(0, 12, 0, 0)}
        Dim ok As New Button With {.IsDefault = True, .MinWidth = 90, .Padding = New Thickness(8, 4, 8, 4)}
        Dim cancel As New Button With {.IsCancel = True, .MinWidth = 90, .Padding = New Thickness(8, 4, 8, 4),
            .Margin = New Thickness(8, 0, 0, 0)}
        Localize(ok, ContentControl.ContentProperty, "General", "OK")
        Localize(cancel, ContentControl.ContentProperty, "General", "Cancel")
        AddHandler ok.Click, Sub()
            ' Keeps the dialog open and shows a message in _error while any of the three
            ' selections is missing.
            If SelectedWork Is Nothing OrElse _zone.SelectedIndex < 0 OrElse _hemisphere.SelectedIndex < 0 Then
                Localize(_error, TextBlock.TextProperty, "Minetrack", "InvalidUtm") : Return
            End If
            ' Building and at once disposing a projection checks that GDAL accepts the EPSG code
            ' before the dialog closes; any exception shows the map error instead.
            Try : Using projection As New MinetrackMapProjection(Me.Epsg) : End Using
            Catch : Localize(_error, TextBlock.TextProperty, "Minetrack", "MapError") : Return : End Try
            ' Setting DialogResult closes a window shown with ShowDialog; the Cancel button closes
            ' it through IsCancel without reaching this.
            DialogResult = True
        End Sub
        buttons.Children.Add(ok) : buttons.Children.Add(cancel) : layout.Children.Add(buttons)
        Content = layout
    End Sub
End Class
