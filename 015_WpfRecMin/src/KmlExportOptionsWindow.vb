' Collects the settings for a KML export: a UTM zone and hemisphere, how elevation is treated, and
' the OpenEarth choice. The constructor prefills zone and hemisphere from its arguments and builds
' the form. The Export handler validates the input, and only then fills SourceEpsg, UseElevation
' and OpenEarth and closes with DialogResult true. Callers should read those properties only after
' a true result.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports RMFreeCore.Localization

Public Class KmlExportOptionsWindow
    Inherits ParameterWindow

    Public Shared Function T(key As String, ParamArray args() As Object) As String
        Return LocalizationService.T("KmlExport", key, args)
    End Function
    ''' <summary>
    ''' Holds a WGS 84 UTM EPSG code: 32601–32660 for the north, 32701–32760 for the south.
    ''' </summary>
    Public Property SourceEpsg As Integer
    Public Property UseElevation As Boolean
    Public Property OpenEarth As Boolean

    Public Sub New(zone As Integer, hemisphere As String)
        Title = T("Title")
        Width = 470
        SizeToContent = SizeToContent.Height
        WindowStartupLocation = WindowStartupLocation.CenterOwner
        ResizeMode = ResizeMode.NoResize
        ShowInTaskbar = False
        ' Window-level resources are found before application ones, so these give this window a
        ' white background and black text whatever brushes the app's theme defines.
        Resources("AppBackgroundBrush") = Brushes.White
        Resources("AppForegroundBrush") = Brushes.Black
        SetResourceReference(BackgroundProperty, "AppBackgroundBrush")
        SetResourceReference(ForegroundProperty, "AppForegroundBrush")

        Dim root As New StackPanel() With {
            .Margin = New Thickness(20)
        }

        root.Children.Add(New TextBlock() With {
            .Text = T("Hint"),
            .TextWrapping = TextWrapping.Wrap,
            .Margin = New Thickness(0, 0, 0, 16)
        })

        root.Children.Add(New TextBlock() With {.Text = T("Zone")})
        ' A zone outside 1–60, such as 0, leaves the box empty so the user must type one.
        Dim txtZone As New TextBox() With {
            .Text = If(zone >= 1 AndAlso zone <= 60, zone.ToString(CultureInfo.InvariantCulture), ""),
            .Margin = New Thickness(0, 5, 0, 12)
        }
        root.Children.Add(txtZone)

        root.Children.Add(New TextBlock() With {.Text = T("Hemisphere")})
        Dim cmbHemisphere As New ComboBox() With {.Margin = New Thickness(0, 5, 0, 16)}
        cmbHemisphere.Items.Add(New ComboBoxItem() With {.Content = T("North"), .Tag = "N"})
        cmbHemisphere.Items.Add(New ComboBoxItem() With {.Content = T("South"), .Tag = "S"})
        ' Matches N or S ignoring case. Any other value, including Nothing, leaves no selection,
        ' and Export rejects that until a hemisphere is picked.
        cmbHemisphere.SelectedIndex = If(String.Equals(hemisphere, "S", StringComparison.OrdinalIgnoreCase), 1,
                                         If(String.Equals(hemisphere, "N", StringComparison.OrdinalIgnoreCase), 0, -1))
        root.Children.Add(cmbHemisphere)

        ' The shared GroupName makes the two options exclusive. Ground is the default, and only
        ' Absolute makes UseElevation true.
        Dim rbGround As New RadioButton() With {
            .Content = New TextBlock() With {.Text = T("Ground"), .TextWrapping = TextWrapping.Wrap},
            .IsChecked = True,
            .GroupName = "Elevation",
            .Margin = New Thickness(0, 0, 0, 8)
        }
        Dim rbAbsolute As New RadioButton() With {
            .Content = New TextBlock() With {.Text = T("Absolute"), .TextWrapping = TextWrapping.Wrap},
            .GroupName = "Elevation",
            .Margin = New Thickness(0, 0, 0, 16)
        }
        root.Children.Add(rbGround)
        root.Children.Add(rbAbsolute)

        Dim chkOpenEarth As New CheckBox() With {
            .Content = T("OpenEarth"),
            .IsChecked = True,
            .Margin = New Thickness(0, 0, 0, 18)
        }
        root.Children.Add(chkOpenEarth)

        Dim buttons As New StackPanel() With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
        Dim cancel As New Button() With {
            .Content = T("Cancel"),
            .IsCancel = True,
            .MinWidth = 90,
            .Padding = New Thickness(12, 5, 12, 5),
            .Margin = New Thickness(0, 0, 8, 0)
        }
        Dim export As New Button() With {
            .Content = T("Export"),
            .IsDefault = True,
            .MinWidth = 90,
            .Padding = New Thickness(12, 5, 12, 5)
        }
        buttons.Children.Add(cancel)
        buttons.Children.Add(export)
        root.Children.Add(buttons)

        Content = root

        AddHandler export.Click, Sub()
                                     Dim z As Integer
                                     ' Non-integers, zones outside 1–60 and a missing hemisphere
                                     ' get a warning. Returning leaves the dialog open and the
                                     ' properties unchanged.
                                     If Not Integer.TryParse(txtZone.Text, NumberStyles.Integer, CultureInfo.InvariantCulture, z) OrElse z < 1 OrElse z > 60 OrElse cmbHemisphere.SelectedIndex < 0 Then
                                         MessageBox.Show(Me, T("Invalid"), Title, MessageBoxButton.OK, MessageBoxImage.Warning)
                                         Return
                                     End If
                                     ' Index 1 is South: zone 18 south gives 32700 + 18 = 32718,
                                     ' and zone 33 north gives 32633.
                                     SourceEpsg = If(cmbHemisphere.SelectedIndex = 1, 32700, 32600) + z
                                     UseElevation = rbAbsolute.IsChecked.Value
                                     OpenEarth = chkOpenEarth.IsChecked.Value
                                     DialogResult = True
                                 End Sub
    End Sub
End Class
